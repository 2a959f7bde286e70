using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using App.Sync;
using DalroLor;
using PatientSafety;
using SolroTia;
using SolroTia.EDF;
using SolroTia.UI;
using Xunit;

namespace SolroTiaTests {
    /// <summary>
    /// The wizard from the device to a stored, uploaded study: with recordings of the program's
    /// own classes, or in the main window with the FTDI stand-in's oximeter.
    /// </summary>
    [Collection("main program")]
    public class WizardTests {
        static readonly DateTime Night = new DateTime(2024, 3, 1, 22, 0, 0);
        static readonly DateTime BirthDate = new DateTime(1980, 1, 2);

        /// <summary>A serial oximeter's recording of one reading a second.</summary>
        static IOximeterRecording Recording(DateTime start, TimeSpan length, bool lost = false) {
            var readings = Enumerable.Range(0, (int)length.TotalSeconds + 1).Select(s => new Reading(start.AddSeconds(s), 95, 0, 60, false)).ToList();
            return new Oximetry.OximeterRecording(new RecordSeries(1, readings, true, true, lost, false));
        }

        /// <summary>The wizard of a new main view, shown, holding the recordings grouped by these rules.</summary>
        static ucWizard Wizard(int within, int minimum, int maximum, params IOximeterRecording[] recordings) {
            TestProgram.Configure("demo", "demo123");
            Global.AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS = within;
            Global.AppConfig.STUDY_MIN_HR_DURATION = minimum;
            Global.AppConfig.STUDY_MAX_HR_DURATION = maximum;
            Global.CurrentOximeter = new TestOximeter();
            Global.Main = new ucMain();
            new Form { Controls = { Global.Main } }.Show();
            Global.Main.ucWizard1.AddRecording(recordings.ToList());
            Global.Main.ucWizard1.LoadRecordingsMatchingCriteria(Global.CurrentOximeter);
            return Global.Main.ucWizard1;
        }

        static List<ucWizardDownload> Studies(ucWizard wizard) {
            return TestProgram.Field<List<ucWizardDownload>>(wizard, "listDownloadControls");
        }

        static void EnterPatient(ucWizard wizard, string first, string last) {
            wizard.txtPFname.Text = first;
            wizard.txtPLname.Text = last;
            TestProgram.Field<DateTimePicker>(wizard, "dobDateTimePicker").Value = BirthDate;
        }

        /// <summary>The main window, shown, with its device found; closed by the caller.</summary>
        static frmMain MainWindow() {
            TestProgram.Configure("demo", "demo123");
            Global.CurrentOximeter = null;
            var window = new frmMain();
            window.Show();
            return window;
        }

        static KeyValuePair<string, SleepTransactionData> StoredCase(string firstName) {
            return Global.GetStoredCases().Single(c => c.Value.Patient != null && c.Value.Patient.NameFirst == firstName);
        }

        [Fact]
        public void TheDevicePanelShowsTheConnectedOximeterAndItsRecordingsReachTheWizard() {
            using (var window = MainWindow()) {
                var device = Global.Main.ucDevice1;

                Assert.True(device.IsConnected);
                Assert.Equal("Stand-in Oximeter", TestProgram.Field<Label>(device, "labelDevice").Text);
                Assert.Contains("SIM00001", TestProgram.Field<Label>(device, "labelSerial").Text);
                Assert.Equal(3, TestProgram.Field<List<IOximeterRecording>>(Global.Main.ucWizard1, "recordings").Count);
            }
        }

        [Fact]
        public void RecordingsAreGroupedIntoStudiesByTheRules() {
            var first = Recording(Night, TimeSpan.FromHours(2));
            var lost = Recording(Night.AddHours(2).AddMinutes(10), TimeSpan.FromHours(1), true);
            var later = Recording(Night.AddHours(5), TimeSpan.FromMinutes(30));
            var wizard = Wizard(30, 0, 24, first, lost, later, Recording(Night.AddHours(7), TimeSpan.FromSeconds(30)), Recording(Night.AddHours(9), TimeSpan.FromSeconds(1)));
            var studies = Studies(wizard);

            Assert.Equal(new[] { new[] { first, lost }, new[] { later } }, studies.Select(s => s.study.Recordings.ToArray()));
            Assert.Equal(Color.FromArgb(255, 204, 204), studies[0].BackColor);
            Assert.Equal(new[] { false, true }, studies.Select(s => s.ckDownload.Checked));

            TestProgram.Field<RadioButton>(wizard, "radioButtonShowAllRecordings").Checked = true;

            Assert.Equal("4", TestProgram.Field<Label>(wizard, "numberOfRecordings").Text);
        }

        [Fact]
        public void ARuleChangeRegroupsAndIsSavedAndABadOneIsRefused() {
            var wizard = Wizard(30, 0, 24, Recording(Night, TimeSpan.FromHours(3)), Recording(Night.AddHours(5), TimeSpan.FromMinutes(30)));
            var minimum = TestProgram.Field<ucWizardDownloadSleepStudyCriteriaPanel>(wizard, "ucSleepStudyDeviceRules1").minDurationTextBox;
            Func<string, List<string>> type = text => TestProgram.Answering("", () => {
                minimum.Text = text;
                TestProgram.Call(wizard, "minDurationTextBox_KeyUp", minimum, new KeyEventArgs(Keys.D1));
            });

            var accepted = type("1");
            Global.AppConfig = null;
            int saved = Global.InitializeConfiguration().STUDY_MIN_HR_DURATION;
            var notANumber = type("x");
            string restored = minimum.Text;
            var pipe = type("1|");

            Assert.Empty(accepted);
            Assert.Equal(1, saved);
            Assert.Single(Studies(wizard));
            Assert.Single(notANumber);
            Assert.Equal("1", restored);
            Assert.Single(pipe);
            Assert.Equal(1, Global.AppConfig.STUDY_MIN_HR_DURATION);
        }

        [Fact]
        public void APatientIdNeedsBothNamesAndABirthDateAndNothingIsDownloadedWithout() {
            var wizard = Wizard(30, 0, 24, Recording(Night, TimeSpan.FromHours(3)));
            int cases = Global.GetStoredCases().Count;

            EnterPatient(wizard, "Ada", "Byron");
            string id = wizard.txtPid.Text;
            wizard.txtPLname.Text = "";
            string withoutLastName = wizard.txtPid.Text;
            TestProgram.Answering("", () => wizard.downloadButton.PerformClick());

            Assert.Equal("ada_byron_1_1980-01-02", id);
            Assert.Equal("", withoutLastName);
            Assert.Equal(Language.CurrentLanguage.RequiredField, TestProgram.Field<ErrorProvider>(wizard, "errors").GetError(wizard.txtPLname));
            Assert.Equal(cases, Global.GetStoredCases().Count);
        }

        [Fact]
        public void DownloadSelectedStoresUploadsAndFetchesTheReportOfTheTickedStudy() {
            using (var window = MainWindow()) {
                var wizard = Global.Main.ucWizard1;
                Global.AppConfig.STUDY_MIN_HR_DURATION = 0;
                wizard.LoadRecordingsMatchingCriteria(Global.CurrentOximeter);
                EnterPatient(wizard, "Dora", "Download");
                var study = Studies(wizard).Single();

                var downloaded = TestProgram.Answering("", () => wizard.downloadButton.PerformClick());
                study.ckDownload.Checked = false;
                var noneTicked = TestProgram.Answering("", () => wizard.downloadButton.PerformClick());
                study.ckDownload.Checked = true;
                TestProgram.Configure("demo", "wrong");
                var signedOut = TestProgram.Answering("", () => wizard.downloadButton.PerformClick());

                Assert.Empty(downloaded);
                var stored = StoredCase("Dora");
                Assert.Equal(new DateTime(2024, 3, 2, 6, 0, 0), stored.Value.StartTime);
                TestProgram.AssertSent(stored);
                Assert.True(study.IsProgressComplete());
                Assert.Single(noneTicked);
                Assert.NotEmpty(signedOut);
                Assert.Single(Global.GetStoredCases(), c => c.Value.Patient != null && c.Value.Patient.NameFirst == "Dora");
            }
        }

        [Fact]
        public void AllRecordingsModeDownloadsTheTickedRecordingsAsOneStudyOfAtMostADay() {
            using (var window = MainWindow()) {
                var wizard = Global.Main.ucWizard1;
                TestProgram.Field<RadioButton>(wizard, "radioButtonShowAllRecordings").Checked = true;
                EnterPatient(wizard, "Alma", "Allrecordings");
                foreach (ucRecording row in TestProgram.Field<Panel>(wizard, "panelSleepStudyRecordings").Controls.OfType<ucRecording>())
                    TestProgram.Field<CheckBox>(row, "chkImport").Checked = true;

                TestProgram.Answering("", () => wizard.downloadButton.PerformClick());
                var tooLong = TestProgram.Answering("", () => Assert.False(wizard.CheckDownloadRange(new List<IOximeterRecording> {
                    Recording(Night, TimeSpan.FromHours(2)), Recording(Night.AddHours(24), TimeSpan.FromHours(1)) })));

                var stored = StoredCase("Alma");
                var edf = new EDFFile();
                edf.readFile(Path.ChangeExtension(stored.Key, PatientConnectionResources.EXTENSION_EDF));
                Assert.Equal(new[] { new DateTime(2024, 3, 1, 22, 15, 0), new DateTime(2024, 3, 2, 6, 1, 36) }, new[] { stored.Value.StartTime, stored.Value.EndTime });
                Assert.Equal(new[] { 1, 27996 }, new[] { edf.Header.DurationOfDataRecordInSeconds, edf.DataRecords.Count });
                TestProgram.AssertSent(stored);
                Assert.Single(tooLong);
            }
        }

        [Fact]
        public void AnImportedEdfGetsTheLabelsOfItsDeviceKindIsRescaledStoredAndSent() {
            TestProgram.Configure("demo", "demo123");
            Func<(string, double, double[])[], List<EDFSignal>> import = signals => {
                string path = Path.GetTempFileName();
                TestEdf.Write(path, signals);
                Global.SleepTransactionData = new SleepTransactionData { Patient = new PatientSafety.Patient() };
                Global.studyedffilepath = ucPatientSleepStudy.GetUniqueFileName("eve_import");
                ucPatientSleepStudy.ImportEDF(path, "Eve", "Import", "eve_import", BirthDate);
                var read = new EDFFile();
                read.readStream(new StreamReader(new MemoryStream(Global.SleepTransactionData.EDFBytes)));
                return read.Header.Signals;
            };
            Func<string, (string, double, double[])> signal = label => (label, 100, new double[] { 10, 20 });

            var plethysmogram = import(new[] { signal("Plethysmogram"), signal("nasal_pressure"), signal("effort"), signal("Flow"), signal("Position") });
            var multiFlow = import(new[] { signal("Flow A"), signal("Flow B"), signal("Flow C"), signal("sao2"), signal("Resp"), signal("Time") });
            var generic = import(new[] { signal("SaO2"), signal("Pulse Rate"), signal("Body Position"), signal("Thorax Effort"), signal("LM") });
            string sent = Path.ChangeExtension(Global.studyedffilepath, PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA);
            new FileManager().SaveFile("import", Global.SleepTransactionData.EDFBytes);

            Assert.Equal(new[] { "Airflow", "SPO2", "Snore", "CAN1", "LEGR" }, plethysmogram.Select(s => s.Label));
            Assert.Equal(new[] { "Airflow", "CAN1", "POS", "Pulse", "Erect" }, multiFlow.Select(s => s.Label));
            Assert.Equal(new[] { "SPO2", "Pulse", "POS", "Chest", "LEGR" }, generic.Select(s => s.Label));
            Assert.All(generic, s => Assert.Equal(new float[] { 0, 20, -32768, 32767 }, new[] { s.PhysicalMinimum, s.PhysicalMaximum, s.DigitalMinimum, s.DigitalMaximum }));
            TestProgram.AssertSent(Global.GetStoredCases().Single(c => c.Key == sent));
        }
    }
}
