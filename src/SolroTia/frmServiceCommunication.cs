using System;
using System.ComponentModel;
using System.Net;
using System.Web.Services.Protocols;
using System.Windows.Forms;

namespace SolroTia
{
    /// <summary>
    /// Shown while the program reads its settings and signs in to the service with the stored
    /// login, before the main window opens. Cancel ends the program (DialogResult.Abort).
    /// </summary>
    public class frmServiceCommunication : Form
    {
        private IContainer components = null;
        private Label lblStatus;
        private Button btnCancel;
        /// <summary>
        /// No update is offered here, so showUpdates changes nothing; the program passes false.
        /// </summary>
        public frmServiceCommunication(bool showUpdates)
        {
            InitializeComponent();
        }

        /// <summary>
        /// The settings are read (made on a first run); with a stored login, outside -dev and
        /// with the service reachable, the login is checked.
        /// </summary>
        private void OnShown(object sender, EventArgs e)
        {
            Application.DoEvents();
            AppConfiguration config = Global.AppConfig;
            if (Global.IsProtectedMode() && Global.checkInternetConnection() && !string.IsNullOrEmpty(config.Login) && !string.IsNullOrEmpty(config.Password))
            {
                try
                {
                    Global.IsUserAuthenticated = Global.WebServices.Authenticate(config.Login, config.Password, Global.ProductVersion());
                }
                catch (Exception ex) when (ex is WebException || ex is SoapException)
                {
                    Global.IsUserAuthenticated = false;
                }
            }
            DialogResult = DialogResult.OK;
        }

        private void OnCancelClick(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Abort;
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
            this.lblStatus = new System.Windows.Forms.Label();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // lblStatus
            // 
            this.lblStatus.Location = new System.Drawing.Point(12, 20);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(330, 20);
            this.lblStatus.TabIndex = 0;
            this.lblStatus.Text = "Contacting the SolroTia service...";
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(267, 55);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.Click += new System.EventHandler(this.OnCancelClick);
            // 
            // frmServiceCommunication
            // 
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(354, 90);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.lblStatus);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "frmServiceCommunication";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = PatientConnectionResources.APPNAME;
            this.Shown += new System.EventHandler(this.OnShown);
            this.ResumeLayout(false);
        }
    }
}
