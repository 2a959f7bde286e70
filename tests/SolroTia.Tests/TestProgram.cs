using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using SolroTia;

namespace SolroTiaTests {
    /// <summary>
    /// The program's state for its tests: its service at the stand-in that tests/run.sh starts,
    /// its settings, and the dialogs it opens.
    /// </summary>
    static class TestProgram {
        /// <summary>
        /// Inside xunit's application domain Mono's settings provider does not read the test
        /// assembly's config file, so the SOAP URL is read from that section here, before any
        /// proxy is made.
        /// </summary>
        static TestProgram() {
            var section = (ClientSettingsSection)ConfigurationManager.GetSection("applicationSettings/PatientSafety_Services.PatientSafety.My.MySettings");
            string url = section.Settings.Get("PatientSafety_Services_PatientSafety_Service").Value.ValueXml.InnerText;
            Global.WebServices.Url = url;
            Directory.CreateDirectory(Global.AppDataPath);
        }

        public static readonly string SettingsFile = Global.AppDataPath + PatientConnectionResources.LOCAL_CONFIG_FILENAME;

        /// <summary>Saves settings with this login and the seed's first organization.</summary>
        public static void Configure(string login, string password) {
            Global.AppConfig = new AppConfiguration { Login = login, Password = password, DefaultOrganization_ID = 1 };
            Global.SaveAppConfiguration(Global.AppConfig);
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
        /// Answers every dialog the action opens: the first text box gets the answer, OK is
        /// clicked (or the dialog closed), and each dialog's caption and labels are kept.
        /// </summary>
        public static List<string> Answering(string answer, Action action) {
            var texts = new List<string>();
            var answerer = new Timer { Interval = 200 };
            answerer.Tick += (sender, e) => {
                foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList()) {
                    var controls = form.Controls.Cast<Control>().ToList();
                    texts.Add(form.Text + ": " + string.Join(" ", controls.OfType<Label>().Select(l => l.Text)));
                    var box = controls.OfType<TextBox>().FirstOrDefault();
                    if (box != null)
                        box.Text = answer;
                    var ok = controls.OfType<Button>().FirstOrDefault(b => b.Text.Replace("&", "") == "OK");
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
