using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using SolroTia;

namespace SolroTiaTests {
    /// <summary>
    /// The program's state for its tests: its settings and the dialogs it opens; its services
    /// are the stand-in that tests/run.sh starts, at the addresses of the test configuration.
    /// </summary>
    static class TestProgram {
        /// <summary>
        /// The data folder and the log, as the program makes them when it starts.
        /// </summary>
        static TestProgram() {
            Directory.CreateDirectory(Global.AppDataPath);
            Log.ClearLog();
        }

        /// <summary>
        /// What the desktop was asked to open: the xdg-open that tests/run.sh puts first on the
        /// PATH writes it to the file XDG_OPEN_LOG names.
        /// </summary>
        public static string[] OpenedFiles() {
            string log = Environment.GetEnvironmentVariable("XDG_OPEN_LOG");
            return File.Exists(log) ? File.ReadAllLines(log) : new string[0];
        }

        public static readonly string SettingsFile = Global.AppDataPath + PatientConnectionResources.LOCAL_CONFIG_FILENAME;

        /// <summary>Saves settings with this login and the seed's first organization.</summary>
        public static void Configure(string login, string password) {
            Global.AppConfig = new AppConfiguration { Login = login, Password = password, DefaultOrganization_ID = 1 };
            Global.SaveAppConfiguration(Global.AppConfig);
        }

        /// <summary>The case was uploaded, its EDF is beside it and its report PDF where its row looks.</summary>
        public static void AssertSent(KeyValuePair<string, PatientSafety.SleepTransactionData> stored) {
            var data = stored.Value;
            Xunit.Assert.NotEqual(DateTime.MinValue, data.UploadedLastDateTime);
            Xunit.Assert.Contains(data.GuidCase, ServiceStore());
            Xunit.Assert.True(File.Exists(Path.ChangeExtension(stored.Key, PatientConnectionResources.EXTENSION_EDF)));
            Xunit.Assert.StartsWith("%PDF", File.ReadAllText(ReportFile(data)));
        }

        /// <summary>Where a case's report PDF is kept.</summary>
        public static string ReportFile(PatientSafety.SleepTransactionData data) {
            return Global.AppDataPath + data.StartTime.ToString(My.Resources.Resources.PdfStartTimeFormat)
                + data.EndTime.ToString(My.Resources.Resources.PdfEndTimeFormat) + data.GuidCase + My.Resources.Resources.ReportPdfExtension;
        }

        public static string ServiceStore() {
            return File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("REPORT_SERVICE_DATA"), "store.json"));
        }

        public static T Field<T>(object owner, string name) {
            return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        public static void Call(object owner, string method, params object[] arguments) {
            owner.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(owner, arguments);
        }

        /// <summary>
        /// Answers every dialog the action opens: the first text box gets the answer, a folder
        /// picker its first folder (the desktop), the button is clicked (or the dialog closed),
        /// and each dialog's caption and labels are kept.
        /// </summary>
        public static List<string> Answering(string answer, Action action, string button = "OK") {
            var texts = new List<string>();
            var answerer = new Timer { Interval = 200 };
            answerer.Tick += (sender, e) => {
                foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList()) {
                    var controls = form.Controls.Cast<Control>().ToList();
                    texts.Add(form.Text + ": " + string.Join(" ", controls.OfType<Label>().Select(l => l.Text)));
                    var box = controls.OfType<TextBox>().FirstOrDefault();
                    if (box != null)
                        box.Text = answer;
                    var folders = controls.OfType<TreeView>().FirstOrDefault();
                    if (folders != null)
                        folders.SelectedNode = folders.Nodes[0];
                    var ok = controls.OfType<Button>().FirstOrDefault(b => b.Text.Replace("&", "") == button);
                    if (ok != null)
                        ok.PerformClick();
                    else
                        form.Close();
                }
            };
            answerer.Start();
            action();
            answerer.Stop();
            return texts;
        }
    }
}
