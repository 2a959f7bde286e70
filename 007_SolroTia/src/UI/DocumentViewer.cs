using System.ComponentModel;
using System.Windows.Forms;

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

        public void CreatePatientRecordControls()
        {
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
