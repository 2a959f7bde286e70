/*
 * Shows the settings user control in a fixed dialog and handles a password-reset request from its
 * link. The link handler goes on only when Global.checkLogin and Global.checkInternetConnection
 * both return true, then asks for an email address in an input box and posts it to the reset
 * endpoint. Each outcome is reported in a message box, and the finally block re-enables the link
 * on every path.
 */
using System;
using System.Windows.Forms;
using System.Net.Mail;
using System.Net;
using My.Resources;
using Microsoft.Win32;

using System.Net.NetworkInformation;
using PatientSafety.HttpClient;
using PatientSafety.HttpClient.Models;


namespace SolroTia
{
   public partial class frmSettings : System.Windows.Forms.Form
   {

	  public frmSettings()
	  {

		 InitializeComponent();
		 // Pressing Enter anywhere in the dialog clicks the settings control's OK button.
		 this.AcceptButton = ucSetup1.btnOk;
	  }

	  public void frmSettings_Load(System.Object sender, EventArgs e)
	  {
		 showSettings();
	  }

	  internal void loadSettings() {
		 showSettings();
	  }

	  private void showSettings() {
		 ucSetup1.Visible = true;
	  }

	  private void linkLabel3_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
	  {
		 LinkLabel ctl = ((LinkLabel)sender);
		 // The link stays disabled while the request runs, so a second click can't start another
		 // request.
		 ctl.Enabled = false;
		 try {

            if (Global.checkLogin()) {

               if (Global.checkInternetConnection()) {
                  
                  // Cancelling the input box returns an empty string, and Trim turns a blank entry
                  // into one too.
                  string _email = Microsoft.VisualBasic.Interaction.InputBox(PatientSafetyLibrary.BuildStrings.CONNECTION_CENTER_WRONG_FORGOTEN_PASSWORD_QUESTION, PatientSafetyLibrary.BuildStrings.CONNECTION_CENTER_PASSWORD_RECOVERY, "", -1, -1).Trim();

                  if (Global.isEmail(_email)) {
				  	
					 User user_info = new User(){email = _email};

                     // The success message is shown as soon as Post returns without throwing.
                     MessageWrapper msgw = ReportManagerHttpClientWrapper.Post<MessageWrapper>(null, null, PatientSafetyLibrary.BuildStrings.INFO_RESETPASSWORD_ENDPOINT, user_info);

                     MessageBox.Show(PatientSafetyLibrary.BuildStrings.CONNECTION_CENTER_FORGOTEN_PASSWORD_EMAIL_SUCCESS, PatientSafetyLibrary.BuildStrings.CONNECTION_CENTER_PASSWORD_RECOVERY, MessageBoxButtons.OK, MessageBoxIcon.Information);
                  
				  } else {
                     
					 // An empty entry throws with an empty message, so the catch shows only the
					 // MERGE_ERROR text.
					 String exceptionerrormessage = String.Empty;
				  	
					 if (_email.Trim() != String.Empty) {
					 	exceptionerrormessage = PatientSafetyLibrary.BuildStrings.CONNECTION_CENTER_INVALID_EMAIL;
					 }
					 
					 throw new WebException(exceptionerrormessage);
                  }
			   } else {
                  
				  MessageBox.Show(PatientSafetyLibrary.BuildStrings.UI_UC_REGISTRATION_INTERNET_NOT_AVAILABLE, PatientSafetyLibrary.BuildStrings.ERROR, MessageBoxButtons.OK, MessageBoxIcon.Information);
			   }
			} else {
               
			   MessageBox.Show(PatientSafetyLibrary.BuildStrings.CONNECTION_CENTER_WRONG_FORGOTEN_PASSWORD_SERVICE_UNAVAILABLE, PatientSafetyLibrary.BuildStrings.ERROR, MessageBoxButtons.OK, MessageBoxIcon.Information);
		    }
		    
			return;
		 } catch (WebException err) {
            
			// This catches the validation throw above and any WebException from Post; other
			// exception types pass through after the finally block.
			MessageBox.Show(PatientSafetyLibrary.BuildStrings.MERGE_ERROR + err.Message, PatientSafetyLibrary.BuildStrings.CONNECTION_CENTER_PASSWORD_RECOVERY, MessageBoxButtons.OK, MessageBoxIcon.Information);
		    return;
		 } finally {
		 	ctl.Enabled = true;
		 }
	  }
   }
}
