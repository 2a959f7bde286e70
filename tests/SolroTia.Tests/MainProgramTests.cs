using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using SolroTia;
using SolroTia.UI;
using Xunit;

namespace SolroTiaTests {
    /// <summary>
    /// The program's own classes under Xvfb, against the report service stand-in; they share the
    /// program's static state, so they run one after another.
    /// </summary>
    [Collection("main program")]
    public class MainProgramTests {
        static readonly string SettingsFile = Global.AppDataPath + PatientConnectionResources.LOCAL_CONFIG_FILENAME;

        /// <summary>
        /// Inside xunit's application domain Mono's settings provider does not read the test
        /// assembly's config file, so the SOAP URL is read from that section here.
        /// </summary>
        static MainProgramTests() {
            var section = (ClientSettingsSection)ConfigurationManager.GetSection("applicationSettings/PatientSafety_Services.PatientSafety.My.MySettings");
            string url = section.Settings.Get("PatientSafety_Services_PatientSafety_Service").Value.ValueXml.InnerText;
            Global.WebServices.Url = url;
            Directory.CreateDirectory(Global.AppDataPath);
        }

        static void Configure(string login, string password) {
            Global.AppConfig = new AppConfiguration { Login = login, Password = password };
            Global.SaveAppConfiguration(Global.AppConfig);
        }

        /// <summary>The settings dialog, kept open after OK or Cancel so that it can be read.</summary>
        static frmSettings OpenSettings() {
            var settings = new frmSettings();
            settings.FormClosing += (sender, e) => e.Cancel = true;
            settings.Show();
            return settings;
        }

        static ComboBox Organizations(frmSettings settings) {
            return (ComboBox)typeof(ucSettings).GetField("SelectOrganizationComboBox", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(settings.ucSetup1);
        }

        [Fact]
        public void StartingMovesTheLastLogToTheHistoryAndMakesEncryptedSettings() {
            string log = Global.AppDataPath + PatientConnectionResources.LOG_FILENAME;
            File.WriteAllText(log, "the run before");
            File.Delete(SettingsFile);
            Global.AppConfig = null;

            Log.ClearLog();
            Log.AddNewLogEntry(PatientConnectionResources.INITIALIZING_APP_CENTER);
            var config = Global.InitializeConfiguration();

            Assert.Contains("the run before", File.ReadAllText(Global.AppDataPath + PatientConnectionResources.LOG_HISTORY_FILENAME));
            Assert.DoesNotContain("the run before", File.ReadAllText(log));
            Assert.Contains(PatientConnectionResources.INITIALIZING_APP_CENTER, File.ReadAllText(log));
            Assert.Equal(config.STUDY_MAX_HR_DURATION, Global.InitializeConfiguration().STUDY_MAX_HR_DURATION);
            Assert.DoesNotContain("AppConfiguration", File.ReadAllText(SettingsFile));
        }

        [Fact]
        public void SigningInWithTheSeedUserListsTheOrganizationsAndKeepsTheLogin() {
            Global.Main = new ucMain();
            Configure("", "");
            using (var settings = OpenSettings()) {
                settings.ucSetup1.txtLogin.Text = "demo";
                settings.ucSetup1.txtPassword.Text = "demo123";

                settings.ucSetup1.btnOk.PerformClick();

                Assert.Equal(settings.ucSetup1.txtSuccessLogin, settings.ucSetup1.lblTestLogin.Text);
                Assert.Equal(2, Organizations(settings).Items.Count);
                Assert.True(Organizations(settings).Visible);
            }
            Global.AppConfig = null;
            var saved = Global.InitializeConfiguration();

            Assert.Equal(new object[] { "demo", "demo123", 1 }, new object[] { saved.Login, saved.Password, saved.DefaultOrganization_ID });
            Assert.DoesNotContain("demo123", File.ReadAllText(SettingsFile));
        }

        [Fact]
        public void AWrongPasswordOrNoServiceIsShownAndCancelKeepsTheSettings() {
            Global.Main = new ucMain();
            Configure("demo", "demo123");
            Global.IsUserAuthenticated = true;
            string url = Global.WebServices.Url;
            using (var unlicensed = OpenSettings())
            using (var wrong = OpenSettings())
            using (var unreachable = OpenSettings())
            using (var cancelled = OpenSettings()) {
                wrong.ucSetup1.txtPassword.Text = "wrong";
                wrong.ucSetup1.btnOk.PerformClick();
                Global.WebServices.Url = "http://127.0.0.1:9/PatientSafety/Service.asmx";
                try {
                    unreachable.ucSetup1.btnOk.PerformClick();
                } finally {
                    Global.WebServices.Url = url;
                }
                Configure("demo", "demo123");
                cancelled.ucSetup1.txtLogin.Text = "someone";
                cancelled.ucSetup1.btnCancel.PerformClick();

                Assert.Empty(Organizations(unlicensed).Items);
                Assert.Equal(wrong.ucSetup1.txtUnsuccessLogin, wrong.ucSetup1.lblTestLogin.Text);
                Assert.Equal(unreachable.ucSetup1.txtConnectionProblem, unreachable.ucSetup1.lblConnectionStatus.Text);
            }
            Global.AppConfig = null;
            Assert.Equal("demo", Global.InitializeConfiguration().Login);
        }

        /// <summary>
        /// Answers every dialog the action opens: the first text box gets the answer, OK is
        /// clicked, and each dialog's caption and labels are kept.
        /// </summary>
        static List<string> Answering(string answer, Action action) {
            var texts = new List<string>();
            var answerer = new System.Windows.Forms.Timer { Interval = 200 };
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

        [Fact]
        public void ForgotPasswordSendsTheRequestOrExplainsWhatIsWrong() {
            Configure("demo", "demo123");
            using (var settings = OpenSettings()) {
                var link = (LinkLabel)settings.Controls["linkLabel3"];
                MethodInfo click = typeof(frmSettings).GetMethod("linkLabel3_LinkClicked", BindingFlags.NonPublic | BindingFlags.Instance);
                Func<string, List<string>> ask = answer => Answering(answer, () => click.Invoke(settings, new object[] { link, null }));

                var sent = ask("demo@north.example.org");
                var invalid = ask("not an address");
                var blank = ask("");

                string store = File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("REPORT_SERVICE_DATA"), "store.json"));
                Assert.All(new[] { sent, invalid, blank }, dialogs => Assert.Equal(2, dialogs.Count));
                Assert.Contains("demo@north.example.org", store);
                Assert.DoesNotContain("not an address", store);
            }
        }

        [Fact]
        public void AnUnhandledExceptionIsLoggedReportedAndShown() {
            Configure("demo", "demo123");
            Log.ClearLog();
            var shown = new List<string>();
            var closer = new System.Windows.Forms.Timer { Interval = 200 };
            closer.Tick += (sender, e) => {
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList()) {
                    shown.Add(form.Text);
                    form.Close();
                }
            };
            closer.Start();

            typeof(ConnectionCenter).GetMethod("Application_ThreadException", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { null, new ThreadExceptionEventArgs(new InvalidOperationException("unhandled marker")) });
            closer.Stop();

            Assert.Contains("unhandled marker", File.ReadAllText(Global.AppDataPath + PatientConnectionResources.LOG_FILENAME));
            Assert.Contains("unhandled marker", File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("REPORT_SERVICE_DATA"), "store.json")));
            Assert.Contains(PatientConnectionResources.APPNAME, shown);
        }
    }
}
