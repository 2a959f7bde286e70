using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using PatientSafety;
using SolroTia;
using SolroTia.EDF;
using SolroTia.UI;
using Xunit;

namespace SolroTiaTests {
    /// <summary>
    /// The stored cases in the main view's list and what a user does with a row, against the
    /// report service stand-in.
    /// </summary>
    [Collection("main program")]
    public class CaseListTests {
        static readonly DateTime Start = new DateTime(2024, 3, 1, 22, 0, 0);

        /// <summary>Stores a case beside an EDF of two signals, as the program writes them.</summary>
        static string StoreCase(string first, DateTime start, DateTime uploaded = default(DateTime), DateTime requiredBy = default(DateTime)) {
            TestProgram.Configure("demo", "demo123");
            string edf = Path.GetTempFileName();
            TestEdf.Write(edf, ("SaO2", 100, new double[] { 95, 96, 97 }), ("Pulse", 300, new double[] { 60, 61, 62 }));
            var data = new SleepTransactionData {
                Patient = new Patient { NameFirst = first, NameLast = "Case", Phone = "555-" + first, BirthDate = new DateTime(1980, 1, 2), RequestNumber = first.ToLower() + "_case" },
                Id_Organization = 1, StartTime = start, EndTime = start == DateTime.MinValue ? start : start.AddSeconds(3),
                UploadedLastDateTime = uploaded == default(DateTime) ? DateTime.MinValue : uploaded,
                GuidCase = uploaded == default(DateTime) ? null : Guid.NewGuid().ToString(),
                RequiredByDateTime = requiredBy == default(DateTime) ? DateTime.MinValue : requiredBy,
                EDFBytes = File.ReadAllBytes(edf)
            };
            string path = ucPatientSleepStudy.GetUniqueFileName(data.Patient.RequestNumber);
            Global.WriteToDisk(path, data);
            return Path.ChangeExtension(path, PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA);
        }

        /// <summary>A case stored and sent through the program, with its report PDF.</summary>
        static string SendCase(string first) {
            string file = StoreCase(first, Start);
            var data = (SleepTransactionData)Global.DeserializeObject(Global.GetSerializedObject(file), typeof(SleepTransactionData));
            data.EDFBytes = File.ReadAllBytes(Path.ChangeExtension(file, PatientConnectionResources.EXTENSION_EDF));
            Global.SleepTransactionData = data;
            Global.studyedffilepath = file;
            new FileManager().SaveFile(first, data.EDFBytes);
            return file;
        }

        /// <summary>The rows of a new main view, shown, listing the stored cases.</summary>
        static List<ucSleepStudySmallIconView> Rows() {
            TestProgram.Configure("demo", "demo123");
            Global.IsUserAuthenticated = true;
            Global.Main = new ucMain();
            new Form { Controls = { Global.Main }, Size = new Size(1000, 700) }.Show();
            Global.Main.RefreshCaseList();
            return TestProgram.Field<Panel>(Global.Main.documentViewer1, "rowsPanel").Controls.OfType<ucSleepStudySmallIconView>().ToList();
        }

        static ucSleepStudySmallIconView Row(string file) {
            return Rows().Single(r => r.FileName == file);
        }

        static string Text(ucSleepStudySmallIconView row, string control) {
            return TestProgram.Field<Control>(row, control).Text;
        }

        static void Click(ucSleepStudySmallIconView row, string handler) {
            TestProgram.Call(row, handler, row, EventArgs.Empty);
        }

        /// <summary>
        /// A click on a row's link as Windows Forms delivers it: the link's own mouse down, then
        /// its click, then its own mouse up.
        /// </summary>
        static void Press(ucSleepStudySmallIconView row, string link) {
            var label = TestProgram.Field<LinkLabel>(row, link);
            var at = new MouseEventArgs(MouseButtons.Left, 1, label.Width / 2, label.Height / 2, 0);
            TestProgram.Call(label, "OnMouseDown", at);
            TestProgram.Call(label, "OnClick", at);
            TestProgram.Call(label, "OnMouseUp", at);
        }

        static void WaitFor(Func<bool> done) {
            for (int i = 0; i < 100 && !done(); i++) {
                Application.DoEvents();
                Thread.Sleep(100);
            }
            Assert.True(done());
        }

        [Fact]
        public void TheListShowsEachStoredCaseInItsState() {
            TestProgram.Configure("demo", "demo123");
            foreach (string file in Directory.GetFiles(Global.AppDataPath, "*" + PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA))
                File.Delete(file);
            Global.WriteToDisk(Global.AppDataPath + "crashed.cif", new SleepTransactionData());
            string incomplete = StoreCase("Inès", DateTime.MinValue);
            string stored = StoreCase("Sol", Start, requiredBy: DateTime.Now.AddDays(1));
            string sent = StoreCase("Sam", Start, uploaded: DateTime.Now, requiredBy: DateTime.Now.AddDays(10));
            File.WriteAllText(Global.AppDataPath + "unreadable" + PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA, "not a case");

            var rows = Rows();
            Global.FillThePatientCombo(Global.GetPatientNameCombo());
            Func<string, ucSleepStudySmallIconView> row = file => rows.Single(r => r.FileName == file);

            Assert.Equal(4, rows.Count);
            Assert.Equal(My.Resources.Resources.FileCaption, Text(rows.Single(r => r.TransactionData.Patient == null), "dataLink"));
            Assert.Equal(new[] { "Inès Case", "555-Inès", My.Resources.Resources.ResumeCase }, new[] { Text(row(incomplete), "patientName"), Text(row(incomplete), "labelFax"), Text(row(incomplete), "dataLink") });
            Assert.Equal(new[] { "Sol Case", Start.ToShortDateString(), My.Resources.Resources.ExportSleepStudy }, new[] { Text(row(stored), "patientName"), Text(row(stored), "patientLink"), Text(row(stored), "dataLink") });
            Assert.Equal(new[] { "Sam Case", Start.ToString(My.Resources.Resources.Log_DateTime_Format), My.Resources.Resources.Web_Output }, new[] { Text(row(sent), "patientName"), Text(row(sent), "patientLink"), Text(row(sent), "dataLink") });
            Assert.Equal(Color.Pink, TestProgram.Field<Label>(row(stored), "labelFax").BackColor);
            Assert.NotEqual(Color.Pink, TestProgram.Field<Label>(row(incomplete), "labelFax").BackColor);
            Assert.Equal(new[] { "Inès Case", "Sam Case", "Sol Case" }, Global.GetPatientNameCombo().Items.Cast<string>().OrderBy(n => n));
        }

        [Fact]
        public void ViewReportFetchesTheReportOnceAndOpensItOrAsksToSignIn() {
            var data = Row(SendCase("Vic")).TransactionData;
            string report = TestProgram.ReportFile(data);
            File.Delete(report);

            Click(Row(StoredFile("Vic")), "ViewReport");
            WaitFor(() => File.Exists(report) && TestProgram.OpenedFiles().Contains(report));
            File.WriteAllText(report, "on disk");
            Click(Row(StoredFile("Vic")), "ViewReport");
            var row = Row(StoredFile("Vic"));
            Global.IsUserAuthenticated = false;
            var signedOut = TestProgram.Answering("", () => Click(row, "ViewReport"));
            Global.IsUserAuthenticated = true;
            var unknown = Row(StoreCase("Una", Start, uploaded: DateTime.Now));
            var noReport = TestProgram.Answering("", () => {
                Click(unknown, "ViewReport");
                WaitFor(() => TestProgram.ServiceStore().Contains("CreateReport"));
            });

            Assert.Equal("on disk", File.ReadAllText(report));
            Assert.Equal(2, TestProgram.OpenedFiles().Count(f => f == report));
            Assert.Single(signedOut);
            Assert.StartsWith(My.Resources.Resources.WebException, Assert.Single(noReport));
        }

        static string StoredFile(string first) {
            return Global.GetStoredCases().Single(c => c.Value.Patient != null && c.Value.Patient.NameFirst == first).Key;
        }

        [Fact]
        public void SendingAStoredCaseUploadsItsEdfAndFetchesItsReport() {
            string file = StoreCase("Sid", Start);

            Press(Row(file), "dataLink");

            TestProgram.AssertSent(Global.GetStoredCases().Single(c => c.Key == file));
        }

        [Fact]
        public void AnIncompleteCaseResumesAsTheCurrentCase() {
            string file = StoreCase("Rue", DateTime.MinValue);

            Press(Row(file), "dataLink");
            string resumed = Global.studyedffilepath, name = Global.SleepTransactionData.Patient.NameFirst;
            Click(Row(file), "Link_MouseClick");

            Assert.Equal(new[] { file, "Rue" }, new[] { resumed, name });
            Assert.Equal(new[] { "Rue", "Case", "rue_case" }, new[] { Global.Main.ucWizard1.txtPFname.Text, Global.Main.ucWizard1.txtPLname.Text, Global.Main.ucWizard1.txtPid.Text });
        }

        [Fact]
        public void ExportsWriteTheEdfAsCifAndEachSignalAsText() {
            string file = StoreCase("Eli", Start);
            string desktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);

            TestProgram.Answering("", () => Click(Row(file), "ExportEDF_Click"));
            TestProgram.Answering("", () => Click(Row(file), "exportCompumedic_Click"));

            Assert.Equal(File.ReadAllBytes(Path.ChangeExtension(file, PatientConnectionResources.EXTENSION_EDF)), File.ReadAllBytes(Path.Combine(desktop, "Case_Eli_20240301220000.cif")));
            Assert.Equal(new[] { "SaO2\t1", "95", "96", "97" }, File.ReadAllLines(Path.Combine(desktop, "20240506220000_SaO2.txt")));
            Assert.Equal(new[] { "Pulse\t1", "60", "61", "62" }, File.ReadAllLines(Path.Combine(desktop, "20240506220000_Pulse.txt")));
        }

        [Fact]
        public void DeleteRemovesTheCaseAndItsEdfOnlyOnYes() {
            string file = StoreCase("Dee", Start);
            string edf = Path.ChangeExtension(file, PatientConnectionResources.EXTENSION_EDF);

            TestProgram.Answering("", () => Click(Row(file), "deleteSleepStudyToolStripMenuItem_Click"), "No");
            bool kept = File.Exists(file) && File.Exists(edf);
            var row = Row(file);
            TestProgram.Answering("", () => Click(row, "deleteSleepStudyToolStripMenuItem_Click"), "Yes");
            string nameless = Global.AppDataPath + "nameless" + PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA;
            Global.WriteToDisk(nameless, new SleepTransactionData());
            var namelessRow = Row(nameless);
            TestProgram.Answering("", () => Click(namelessRow, "deleteSleepStudyToolStripMenuItem_Click"), "Yes");

            Assert.True(kept);
            Assert.False(File.Exists(file) || File.Exists(edf) || File.Exists(nameless));
            Assert.DoesNotContain(TestProgram.Field<Panel>(Global.Main.documentViewer1, "rowsPanel").Controls.OfType<ucSleepStudySmallIconView>(), r => r.FileName == file);
        }

        [Fact]
        public void ViewReportsOpensTheDataFolder() {
            Rows();

            TestProgram.Call(Global.Main.ucWizard1, "viewReports_Click", null, EventArgs.Empty);

            WaitFor(() => TestProgram.OpenedFiles().Contains(Global.AppDataPath));
        }
    }
}
