using System.ComponentModel;
using System.Windows.Forms;

namespace SolroTia.UI
{
    /// <summary>
    /// The main view: the device panel and the wizard on the left, the patient picker and the
    /// stored cases on the right. A case row sits five parents below this view (row, rows panel,
    /// DocumentViewer, split panel, split container).
    /// </summary>
    public class ucMain : UserControl
    {
        private IContainer components = null;
        private SplitContainer splitContainer1;
        internal ucDevice ucDevice1;
        internal ucWizard ucWizard1;
        internal ComboBox patientCombo;
        internal DocumentViewer documentViewer1;

        public ucMain()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Lists the stored cases again.
        /// </summary>
        public void RefreshCaseList()
        {
            documentViewer1.CreatePatientRecordControls();
        }

        /// <summary>
        /// The case list alone on Main; the wizard beside it on every other screen.
        /// </summary>
        public void ShowScreen(ScreenStates state)
        {
            splitContainer1.Panel1Collapsed = state == ScreenStates.Main;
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
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.ucDevice1 = new SolroTia.UI.ucDevice();
            this.ucWizard1 = new SolroTia.UI.ucWizard();
            this.patientCombo = new System.Windows.Forms.ComboBox();
            this.documentViewer1 = new SolroTia.UI.DocumentViewer();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Panel1.AutoScroll = true;
            this.splitContainer1.Panel1.Controls.Add(this.ucWizard1);
            this.splitContainer1.Panel1.Controls.Add(this.ucDevice1);
            this.splitContainer1.Panel2.Controls.Add(this.documentViewer1);
            this.splitContainer1.Panel2.Controls.Add(this.patientCombo);
            this.splitContainer1.Size = new System.Drawing.Size(1300, 740);
            this.splitContainer1.SplitterDistance = 672;
            this.splitContainer1.TabIndex = 0;
            // 
            // ucDevice1
            // 
            this.ucDevice1.Dock = System.Windows.Forms.DockStyle.Top;
            this.ucDevice1.Name = "ucDevice1";
            this.ucDevice1.Size = new System.Drawing.Size(672, 86);
            this.ucDevice1.TabIndex = 0;
            // 
            // ucWizard1
            // 
            this.ucWizard1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ucWizard1.Name = "ucWizard1";
            this.ucWizard1.Size = new System.Drawing.Size(556, 639);
            this.ucWizard1.TabIndex = 1;
            // 
            // patientCombo
            // 
            this.patientCombo.Dock = System.Windows.Forms.DockStyle.Top;
            this.patientCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.patientCombo.Name = "patientCombo";
            this.patientCombo.TabIndex = 0;
            // 
            // documentViewer1
            // 
            this.documentViewer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.documentViewer1.Name = "documentViewer1";
            this.documentViewer1.TabIndex = 1;
            // 
            // ucMain
            // 
            this.Controls.Add(this.splitContainer1);
            this.Name = "ucMain";
            this.Size = new System.Drawing.Size(1300, 740);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
