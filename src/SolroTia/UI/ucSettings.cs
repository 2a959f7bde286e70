/*
 * Edits the login, password, wizard flag and default organization stored in Global.AppConfig.
 * OnLoad copies the stored values into the controls. It fetches the organization list only when a
 * licensed, protected-mode session is already authenticated. OK runs AuthenticateUser, which on
 * success refetches the list, then writes the fields back, saves, and closes the parent Form with
 * a result based on Global.IsUserAuthenticated. Any selection in the organization picker is saved
 * at once and refreshes the patient list, even while the list is being filled.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using SolroTia.Util;
using PatientSafety.HttpClient;
using PatientSafety.HttpClient.Models;

#endregion

namespace SolroTia.UI
{
    public class ucSettings : UserControl
    {
#region Fields

        private IContainer components;
        internal Button btnCancel;
        internal TabPage TabLogin;
        internal GroupBox GroupBox1;
        internal TextBox txtPassword;
        internal Label lblTestLogin;
        internal Label Label13;
        internal TextBox txtLogin;
        internal Label Label14;
        internal TabControl SettingTabs;
        internal Button btnOk;
        internal Label lblConnectionStatus;
        /// <summary>
        /// These public texts are what lblTestLogin and lblConnectionStatus show, so code holding
        /// the control can replace them before a login attempt runs.
        /// </summary>
        public string txtUnsuccessLogin = "Invalid Login";
        public string txtSuccessLogin = "Successful Login";
        public string txtConnectionProblem = "Connection Problem, could not connect to the selected server";
        private CheckBox ckLaunchWizard;
        private ComboBox SelectOrganizationComboBox;
        private Label SelectOrganizationLabel;

#endregion

#region Public Methods

        public ucSettings()
        {
            // Every child control is created here and the click and selection handlers are
            // attached, so OnLoad and the handlers can rely on these fields being set.
            InitializeComponent();
        }
#endregion

#region Protected Methods

        /// <summary>
        /// Runs each time the control loads, so reopening it re-reads Global.AppConfig and drops
        /// any unsaved edits made in the boxes.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            txtLogin.Text = Global.AppConfig.Login;
            txtPassword.Text = Global.AppConfig.Password;
            ckLaunchWizard.Checked = Global.AppConfig.LaunchWizardImmediately;
            // The picker stays hidden unless the organization list is fetched below with the
            // stored credentials.
            SelectOrganizationComboBox.Visible = false;
            SelectOrganizationLabel.Visible = false;
            lblConnectionStatus.Text = "";
            // Success is shown from the recorded authentication flag without calling the service
            // again; if any of the three checks fails, the picker stays hidden and lblTestLogin
            // keeps its empty designer text.
            if (Global.IsMedicalDeviceLicensed() && Global.IsProtectedMode() && Global.IsUserAuthenticated)
            {
                FillSelectOrganizationCombo();
                lblTestLogin.ForeColor = System.Drawing.Color.Green;
                lblTestLogin.Text = txtSuccessLogin;
            }
        }

        /// <summary>
        /// Assigning DataSource and SelectedIndex below can raise SelectedIndexChanged, so filling
        /// the list can also save settings and refresh the patient list.
        /// </summary>
        private void FillSelectOrganizationCombo()
        {
            // Uses the text now in the login and password boxes, not the saved config, so during
            // OK the newly typed credentials are the ones sent.
            List<Organization> organizations =  ReportManagerHttpClientWrapper.Get<Organization>(
                txtLogin.Text, txtPassword.Text, 
                    SolroTia.Global.Constants.Urls.OrganizationsUrl,
                    null, 100, 0);
            
            List<KeyValuePair> organizationList = new List<KeyValuePair>();
            organizationList.Sort();
            int index = 0;
            int selectedIndex = 0;
            // index counts positions in the returned order; for ids 7, 12 and 30 with a stored
            // default of 12, selectedIndex ends at 1 and the picker opens on the second entry.
            foreach (Organization organization in organizations)
            {
                // Every organization must carry an id; a null id makes Value throw here.
                organizationList.Add(new KeyValuePair(organization.id.Value, organization.name));
                // If the stored default matches no returned organization, selectedIndex stays 0
                // and the first organization becomes the default.
                if (organization.id == Global.AppConfig.DefaultOrganization_ID)
                {
                    selectedIndex = index;
                }
                index++;
            }

            if (organizationList.Count > 0)
            {
                SelectOrganizationComboBox.DataSource = organizationList;
                SelectOrganizationComboBox.SelectedIndex = selectedIndex;
            }
            else
            {
                // Replacing the source with an empty list clears earlier entries, leaving Items
                // empty, which OnSaveClick and the selection handler read as no organization.
                SelectOrganizationComboBox.DataSource = new System.Collections.ArrayList();
            }

            // The resolved choice is saved at once, so a replaced or missing default is persisted
            // even if the dialog is later cancelled.
            if (organizations.Count>0)
            {
                // SelectedItem is read back instead of using selectedIndex directly, so the saved
                // id matches whatever the combo actually holds after any handler ran during the
                // assignment above.
                Global.AppConfig.DefaultOrganization_ID =
                               ((KeyValuePair)SelectOrganizationComboBox.SelectedItem).Key;
                Global.SaveAppConfiguration(Global.AppConfig);
            }

            // The picker is shown only when there is a real choice; a single organization is
            // selected without showing it.
            if (organizations.Count <= 1)
            {
                SelectOrganizationComboBox.Visible = false;
                SelectOrganizationLabel.Visible = false;
            }
            else
            {
                SelectOrganizationComboBox.Visible = true;
                SelectOrganizationLabel.Visible = true;
            }
        }
        #endregion

#region Private Methods

        /// <summary>
        /// The host form is closed only when this control sits directly on a Form.
        /// </summary>
        private void OnCancelClick(object sender, EventArgs e)
        {
            var mainform = this.Parent as Form;
            if (mainform != null)
            {
                mainform.DialogResult = DialogResult.Cancel;
                mainform.Close();
            }
        }


        protected void OnSaveClick(object sender, EventArgs e)
        {
            // Settings are saved whatever the outcome; on success the organization list has just
            // been refetched, so the id stored below comes from the fresh list.
            AuthenticateUser();
            Global.AppConfig.Login = txtLogin.Text;
            Global.AppConfig.Password = txtPassword.Text;
            Global.AppConfig.LaunchWizardImmediately = ckLaunchWizard.Checked;
            // If no list was loaded in this session, for example because authentication failed,
            // Items is empty and the stored default is replaced by the marker below.
            if (SelectOrganizationComboBox.Items.Count > 0)
            {
                Global.AppConfig.DefaultOrganization_ID =
                    ((KeyValuePair) SelectOrganizationComboBox.SelectedItem).Key;
            }
            else
            {
                // int.MinValue marks that no organization is selected.
                Global.AppConfig.DefaultOrganization_ID = int.MinValue;
            }
            Global.SaveAppConfiguration(Global.AppConfig);

            // When the control is hosted inside another container rather than directly on a Form,
            // settings are still saved but nothing is closed.
            Form mainForm = this.Parent as Form;
            if (mainForm != null)
            {
                // Only a successful authentication closes the dialog with OK; any other outcome
                // reports Cancel.
                if (Global.IsUserAuthenticated)
                {
                    mainForm.DialogResult = DialogResult.OK;
                }
                else
                {
                    mainForm.DialogResult = DialogResult.Cancel;
                }
                mainForm.Close();
            }
        }


        private void OnTextBoxClickNew(object sender, EventArgs e)
        {
        }

        private void OnTextBoxClick(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Outside protected mode this always fails without contacting the service. Only
        /// WebException is caught; it clears Global.IsUserAuthenticated, and other
        /// exceptions propagate to the caller.
        /// </summary>
        private bool AuthenticateUser()
        {
            // Clears any earlier connection message so the label shows only the outcome of this
            // attempt.
            lblConnectionStatus.Text = "";
            try
            {
                // The labels are set before the organization list is fetched, and the flag becomes
                // true only after the fetch returns. A WebException from the fetch still clears
                // the flag through the catch below.
                if (Global.IsProtectedMode() && Global.WebServices.Authenticate(txtLogin.Text, txtPassword.Text, Global.ProductVersion()))
                {
                    lblTestLogin.ForeColor = System.Drawing.Color.Green;
                    lblTestLogin.Text = txtSuccessLogin;
                    FillSelectOrganizationCombo();
                    Global.IsUserAuthenticated = true;
                    return true;
                }
                else
                {
                    lblTestLogin.ForeColor = System.Drawing.Color.Red;
                    lblTestLogin.Text = txtUnsuccessLogin;
                    Global.IsUserAuthenticated = false;
                    return false;
                }
            }
            catch (System.Net.WebException)
            {
                lblTestLogin.ForeColor = System.Drawing.Color.Red;
                lblTestLogin.Text = txtUnsuccessLogin;
                lblConnectionStatus.ForeColor = System.Drawing.Color.Red;
                lblConnectionStatus.Text = txtConnectionProblem;
                Global.IsUserAuthenticated = false;
                return false;
            }
        }
        #endregion

        private void OnSelectOrganizationComboBoxSelectedIndexChanged(object sender, EventArgs e)
        {
            // Reads the combo through sender, so the same logic applies however the selection
            // changed, including assignments made by FillSelectOrganizationCombo.
            if (((ComboBox) sender).Items.Count > 0)
            {
                Global.AppConfig.DefaultOrganization_ID =
                    ((KeyValuePair) ((ComboBox) sender).SelectedItem).Key;
            }
            else
            {
                // Uses the same no-organization marker as OnSaveClick.
                Global.AppConfig.DefaultOrganization_ID = int.MinValue;
            }
            // Clearing and restoring txtPFname keeps its text but raises its TextChanged handlers
            // when it was not empty.
            string firstName = Global.Main.ucWizard1.txtPFname.Text;
            Global.Main.ucWizard1.txtPFname.Clear();
            Global.Main.ucWizard1.txtPFname.Text = firstName;
            // lets save settings
            Global.SaveAppConfiguration(Global.AppConfig);
            // Runs on every selection change, including those raised while
            // FillSelectOrganizationCombo fills the list.
            Global.FillThePatientCombo(Global.GetPatientNameCombo());
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Only designer-held components are released here; child controls in Controls are disposed
        /// by base.Dispose.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }


        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.  
        //Do not modify it using the code editor.

        private void InitializeComponent()
        {
            this.btnCancel = new System.Windows.Forms.Button();
            this.TabLogin = new System.Windows.Forms.TabPage();
            this.SelectOrganizationComboBox = new System.Windows.Forms.ComboBox();
            this.SelectOrganizationLabel = new System.Windows.Forms.Label();
            this.ckLaunchWizard = new System.Windows.Forms.CheckBox();
            this.GroupBox1 = new System.Windows.Forms.GroupBox();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.lblTestLogin = new System.Windows.Forms.Label();
            this.Label13 = new System.Windows.Forms.Label();
            this.txtLogin = new System.Windows.Forms.TextBox();
            this.Label14 = new System.Windows.Forms.Label();
            this.SettingTabs = new System.Windows.Forms.TabControl();
            this.btnOk = new System.Windows.Forms.Button();
            this.lblConnectionStatus = new System.Windows.Forms.Label();
            this.TabLogin.SuspendLayout();
            this.GroupBox1.SuspendLayout();
            this.SettingTabs.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(484, 224);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(OnCancelClick);
            // 
            // TabLogin
            // 
            this.TabLogin.Controls.Add(this.SelectOrganizationComboBox);
            this.TabLogin.Controls.Add(this.SelectOrganizationLabel);
            this.TabLogin.Controls.Add(this.ckLaunchWizard);
            this.TabLogin.Controls.Add(this.GroupBox1);
            this.TabLogin.Location = new System.Drawing.Point(4, 22);
            this.TabLogin.Name = "TabLogin";
            this.TabLogin.Padding = new System.Windows.Forms.Padding(3);
            this.TabLogin.Size = new System.Drawing.Size(552, 193);
            this.TabLogin.TabIndex = 2;
            this.TabLogin.Text = "SolroTia Login";
            this.TabLogin.UseVisualStyleBackColor = true;
            // 
            // SelectOrganizationComboBox
            // 
            this.SelectOrganizationComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.SelectOrganizationComboBox.FormattingEnabled = true;
            this.SelectOrganizationComboBox.Location = new System.Drawing.Point(355, 134);
            this.SelectOrganizationComboBox.Name = "SelectOrganizationComboBox";
            this.SelectOrganizationComboBox.Size = new System.Drawing.Size(163, 21);
            this.SelectOrganizationComboBox.TabIndex = 83;
            this.SelectOrganizationComboBox.SelectedIndexChanged += new System.EventHandler(this.OnSelectOrganizationComboBoxSelectedIndexChanged);
            // 
            // SelectOrganizationLabel
            // 
            this.SelectOrganizationLabel.AutoSize = true;
            this.SelectOrganizationLabel.Location = new System.Drawing.Point(352, 118);
            this.SelectOrganizationLabel.Name = "SelectOrganizationLabel";
            this.SelectOrganizationLabel.Size = new System.Drawing.Size(102, 13);
            this.SelectOrganizationLabel.TabIndex = 82;
            this.SelectOrganizationLabel.Text = "Select Organization :";
            // 
            // ckLaunchWizard
            // 
            this.ckLaunchWizard.Checked = true;
            this.ckLaunchWizard.CheckState = System.Windows.Forms.CheckState.Checked;
            this.ckLaunchWizard.Location = new System.Drawing.Point(313, 16);
            this.ckLaunchWizard.Name = "ckLaunchWizard";
            this.ckLaunchWizard.Size = new System.Drawing.Size(237, 38);
            this.ckLaunchWizard.TabIndex = 7;
            this.ckLaunchWizard.Text = "Launch the wizard automatically if there is not enough information to save the re" +
                "port.";
            this.ckLaunchWizard.UseVisualStyleBackColor = true;
            // 
            // GroupBox1
            // 
            this.GroupBox1.Controls.Add(this.txtPassword);
            this.GroupBox1.Controls.Add(this.lblTestLogin);
            this.GroupBox1.Controls.Add(this.Label13);
            this.GroupBox1.Controls.Add(this.txtLogin);
            this.GroupBox1.Controls.Add(this.Label14);
            this.GroupBox1.Location = new System.Drawing.Point(10, 8);
            this.GroupBox1.Name = "GroupBox1";
            this.GroupBox1.Size = new System.Drawing.Size(288, 147);
            this.GroupBox1.TabIndex = 0;
            this.GroupBox1.TabStop = false;
            this.GroupBox1.Text = "SolroTia Login";
            // 
            // txtPassword
            // 
            this.txtPassword.Location = new System.Drawing.Point(112, 65);
            this.txtPassword.MaxLength = 255;
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.Size = new System.Drawing.Size(137, 20);
            this.txtPassword.TabIndex = 8;
            this.txtPassword.UseSystemPasswordChar = true;
            this.txtPassword.Click += new System.EventHandler(this.OnTextBoxClick);
            this.txtPassword.LostFocus += new System.EventHandler(this.OnTextBoxClick);
            // 
            // lblTestLogin
            // 
            this.lblTestLogin.AutoSize = true;
            this.lblTestLogin.Location = new System.Drawing.Point(50, 110);
            this.lblTestLogin.Name = "lblTestLogin";
            this.lblTestLogin.Size = new System.Drawing.Size(0, 13);
            this.lblTestLogin.TabIndex = 0;
            // 
            // Label13
            // 
            this.Label13.AutoSize = true;
            this.Label13.Location = new System.Drawing.Point(49, 65);
            this.Label13.Name = "Label13";
            this.Label13.Size = new System.Drawing.Size(56, 13);
            this.Label13.TabIndex = 7;
            this.Label13.Text = "Password";
            // 
            // txtLogin
            // 
            this.txtLogin.Location = new System.Drawing.Point(112, 39);
            this.txtLogin.MaxLength = 255;
            this.txtLogin.Name = "txtLogin";
            this.txtLogin.Size = new System.Drawing.Size(137, 20);
            this.txtLogin.TabIndex = 6;
            this.txtLogin.Click += new System.EventHandler(this.OnTextBoxClickNew);
            // 
            // Label14
            // 
            this.Label14.AutoSize = true;
            this.Label14.Location = new System.Drawing.Point(49, 39);
            this.Label14.Name = "Label14";
            this.Label14.Size = new System.Drawing.Size(58, 13);
            this.Label14.TabIndex = 5;
            this.Label14.Text = "Login";
            // 
            // SettingTabs
            // 
            this.SettingTabs.Controls.Add(this.TabLogin);
            this.SettingTabs.Location = new System.Drawing.Point(6, 3);
            this.SettingTabs.Name = "SettingTabs";
            this.SettingTabs.SelectedIndex = 0;
            this.SettingTabs.Size = new System.Drawing.Size(560, 219);
            this.SettingTabs.TabIndex = 4;
            // 
            // btnOk
            // 
            this.btnOk.Location = new System.Drawing.Point(364, 224);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(115, 23);
            this.btnOk.TabIndex = 6;
            this.btnOk.Text = "OK";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new System.EventHandler(this.OnSaveClick);
            // 
            // lblConnectionStatus
            // 
            this.lblConnectionStatus.AutoSize = true;
            this.lblConnectionStatus.ForeColor = System.Drawing.Color.Red;
            this.lblConnectionStatus.Location = new System.Drawing.Point(14, 247);
            this.lblConnectionStatus.Name = "lblConnectionStatus";
            this.lblConnectionStatus.Size = new System.Drawing.Size(0, 13);
            this.lblConnectionStatus.TabIndex = 7;
            // 
            // ucSettings
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.SettingTabs);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.lblConnectionStatus);
            this.Name = "ucSettings";
            this.Size = new System.Drawing.Size(573, 283);
            this.TabLogin.ResumeLayout(false);
            this.TabLogin.PerformLayout();
            this.GroupBox1.ResumeLayout(false);
            this.GroupBox1.PerformLayout();
            this.SettingTabs.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
