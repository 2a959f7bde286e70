using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using PatientSafety;

namespace SolroTia.UI
{
    /// <summary>
    /// The list of the cases stored in the data folder, one row each.
    /// </summary>
    public class DocumentViewer : UserControl
    {
        private IContainer components = null;
        private Panel rowsPanel;

        public DocumentViewer()
        {
            InitializeComponent();
        }

        /// <summary>
        /// A row for every case in the data folder, in the state its data implies: one sent shows
        /// its report, any other what it lacks.
        /// </summary>
        public void CreatePatientRecordControls()
        {
            rowsPanel.SuspendLayout();
            var oldRows = rowsPanel.Controls.Cast<Control>().ToList();
            rowsPanel.Controls.Clear();
            // A row's own link click may have called this: the rows go once that click has finished.
            if (oldRows.Count > 0)
            {
                BeginInvoke(new Action(() => oldRows.ForEach(row => row.Dispose())));
            }
            foreach (var stored in Global.GetStoredCases())
            {
                var row = new ucSleepStudySmallIconView { Dock = DockStyle.Top };
                row.OnEditPatientEvent += OnEditPatient;
                rowsPanel.Controls.Add(row);
                if (stored.Value.UploadedLastDateTime != DateTime.MinValue)
                {
                    row.ImportSleepStudy(stored);
                }
                else
                {
                    row.OpenSleepStudy(stored.Value, stored.Key);
                }
            }
            rowsPanel.ResumeLayout();
        }

        /// <summary>
        /// The row's case becomes the current case, shown in the wizard.
        /// </summary>
        private void OnEditPatient(ucPatientSleepStudy.EditPatientEventArgs e)
        {
            var data = (SleepTransactionData)Global.DeserializeObject(Global.GetSerializedObject(e.FilePath), typeof(SleepTransactionData));
            data.Id_Organization = Global.AppConfig.DefaultOrganization_ID;
            Global.SleepTransactionData = data;
            Global.studyedffilepath = e.FilePath;
            ucWizard wizard = Global.Main.ucWizard1;
            wizard.DoFirePatientIdentifierTextChanged = false;
            wizard.txtPFname.Text = data.Patient.NameFirst;
            wizard.txtPLname.Text = data.Patient.NameLast;
            wizard.txtPid.Text = data.Patient.RequestNumber;
            wizard.DoFirePatientIdentifierTextChanged = true;
            Global.ScreenState.Current = ScreenStates.ImportWizard;
            Global.ScreenState.Refresh();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.rowsPanel = new System.Windows.Forms.Panel();
            this.SuspendLayout();
            // 
            // rowsPanel
            // 
            this.rowsPanel.AutoScroll = true;
            this.rowsPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.rowsPanel.Name = "rowsPanel";
            this.rowsPanel.TabIndex = 0;
            // 
            // DocumentViewer
            // 
            this.Controls.Add(this.rowsPanel);
            this.Name = "DocumentViewer";
            this.Size = new System.Drawing.Size(320, 600);
            this.ResumeLayout(false);
        }
    }
}
