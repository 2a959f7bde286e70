using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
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
        /// <summary>The settings dialog, kept open after OK or Cancel so that it can be read.</summary>
        static frmSettings OpenSettings() {
            var settings = new frmSettings();
            settings.FormClosing += (sender, e) => e.Cancel = true;
            settings.Show();
            return settings;
        }

        static ComboBox Organizations(frmSettings settings) {
            return TestProgram.Field<ComboBox>(settings.ucSetup1, "SelectOrganizationComboBox");
        }

        [Fact]
        public void StartingMovesTheLastLogToTheHistoryAndMakesEncryptedSettings() {
            string log = Global.AppDataPath + PatientConnectionResources.LOG_FILENAME;
            File.WriteAllText(log, "the run before");
            File.Delete(TestProgram.SettingsFile);
            Global.AppConfig = null;

            Log.ClearLog();
            Log.AddNewLogEntry(PatientConnectionResources.INITIALIZING_APP_CENTER);
            var config = Global.InitializeConfiguration();

            Assert.Contains("the run before", File.ReadAllText(Global.AppDataPath + PatientConnectionResources.LOG_HISTORY_FILENAME));
            Assert.DoesNotContain("the run before", File.ReadAllText(log));
            Assert.Contains(PatientConnectionResources.INITIALIZING_APP_CENTER, File.ReadAllText(log));
            Assert.Equal(config.STUDY_MAX_HR_DURATION, Global.InitializeConfiguration().STUDY_MAX_HR_DURATION);
            Assert.DoesNotContain("AppConfiguration", File.ReadAllText(TestProgram.SettingsFile));
        }

        [Fact]
        public void SigningInWithTheSeedUserListsTheOrganizationsAndKeepsTheLogin() {
            Global.Main = new ucMain();
            TestProgram.Configure("", "");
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
            Assert.DoesNotContain("demo123", File.ReadAllText(TestProgram.SettingsFile));
        }

        [Fact]
        public void AWrongPasswordOrNoServiceIsShownAndCancelKeepsTheSettings() {
            Global.Main = new ucMain();
            TestProgram.Configure("demo", "demo123");
            Global.IsUserAuthenticated = true;
            string url = Global.WebServices.Url;
            using (var unlicensed = OpenSettings())
            using (var wrong = OpenSettings())
            using (var unreachable = OpenSettings())
            using (var cancelled = OpenSettings()) {
                wrong.ucSetup1.txtPassword.Text = "wrong";
                wrong.ucSetup1.btnOk.PerformClick();
                Global.WebServices.Url = "http://127.0.0.1:9/PatientSafety/Service.asmx";
                Global.IsUserAuthenticated = true;
                try {
                    unreachable.ucSetup1.btnOk.PerformClick();
                } finally {
                    Global.WebServices.Url = url;
                }
                bool authenticatedWithoutService = Global.IsUserAuthenticated;
                TestProgram.Configure("demo", "demo123");
                cancelled.ucSetup1.txtLogin.Text = "someone";
                cancelled.ucSetup1.btnCancel.PerformClick();

                Assert.Empty(Organizations(unlicensed).Items);
                Assert.Equal(wrong.ucSetup1.txtUnsuccessLogin, wrong.ucSetup1.lblTestLogin.Text);
                Assert.Equal(unreachable.ucSetup1.txtConnectionProblem, unreachable.ucSetup1.lblConnectionStatus.Text);
                Assert.False(authenticatedWithoutService);
            }
            // The settings also save from a control that does not sit directly on a form.
            var inPanel = new ucSettings();
            using (var form = new Form { Controls = { new Panel { Controls = { inPanel } } } }) {
                form.Show();
                inPanel.txtLogin.Text = "demo";
                inPanel.txtPassword.Text = "wrong";
                inPanel.btnOk.PerformClick();
            }
            Assert.Equal(inPanel.txtUnsuccessLogin, inPanel.lblTestLogin.Text);
            Global.AppConfig = null;
            Assert.Equal("demo", Global.InitializeConfiguration().Login);
        }

        /// <summary>Runs the action, closing every open form as it comes; gives the forms closed.</summary>
        static List<Form> ClosingEveryForm(Action action) {
            var shown = new List<Form>();
            var closer = new System.Windows.Forms.Timer { Interval = 200 };
            closer.Tick += (sender, e) => {
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList()) {
                    shown.Add(form);
                    form.Close();
                }
            };
            closer.Start();
            action();
            closer.Stop();
            return shown;
        }

        [Fact]
        public void StartingWhereNoRunningCopyIsFoundOpensTheMainWindow() {
            TestProgram.Configure("demo", "demo123");

            var shown = ClosingEveryForm(() => typeof(ConnectionCenter).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { new string[0] }));

            Assert.Contains(shown, form => form is frmMain);
        }

        [Fact]
        public void TheLicenceCheckRefusesNoLicenceFileAndALicenceSignedByAnotherKey() {
            string licencePath = Global.AppDataPath + "license.key";
            Directory.CreateDirectory(Global.AppDataPath);
            File.Delete(licencePath);
            bool withoutFile = Global.IsMedicalDeviceLicensed();
            using (var otherKey = new RSACryptoServiceProvider(2048)) {
                string text = "SolroTia";
                File.WriteAllLines(licencePath, new[] { text, Convert.ToBase64String(otherKey.SignData(Encoding.UTF8.GetBytes(text), new SHA256CryptoServiceProvider())) });
            }
            try {
                Assert.False(withoutFile);
                Assert.False(Global.IsMedicalDeviceLicensed());
            } finally {
                File.Delete(licencePath);
            }
        }

        [Fact]
        public void ForgotPasswordSendsTheRequestOrExplainsWhatIsWrong() {
            TestProgram.Configure("demo", "demo123");
            using (var settings = OpenSettings()) {
                var link = (LinkLabel)settings.Controls["linkLabel3"];
                MethodInfo click = typeof(frmSettings).GetMethod("linkLabel3_LinkClicked", BindingFlags.NonPublic | BindingFlags.Instance);
                Func<string, List<string>> ask = answer => TestProgram.Answering(answer, () => click.Invoke(settings, new object[] { link, null }));

                var sent = ask("demo@north.example.org");
                var invalid = ask("not an address");
                var blank = ask("");

                string store = TestProgram.ServiceStore();
                Assert.All(new[] { sent, invalid, blank }, dialogs => Assert.Equal(2, dialogs.Count));
                Assert.Contains("demo@north.example.org", store);
                Assert.DoesNotContain("not an address", store);
            }
        }

        [Fact]
        public void AnUnhandledExceptionIsLoggedReportedAndShown() {
            TestProgram.Configure("demo", "demo123");
            Log.ClearLog();

            var shown = ClosingEveryForm(() => typeof(ConnectionCenter).GetMethod("Application_ThreadException", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { null, new ThreadExceptionEventArgs(new InvalidOperationException("unhandled marker")) })).Select(form => form.Text);

            Assert.Contains("unhandled marker", File.ReadAllText(Global.AppDataPath + PatientConnectionResources.LOG_FILENAME));
            Assert.Contains("unhandled marker", TestProgram.ServiceStore());
            Assert.Contains(PatientConnectionResources.APPNAME, shown);
        }
    }
}
