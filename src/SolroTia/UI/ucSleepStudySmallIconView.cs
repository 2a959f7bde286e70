/*
 * Displays one saved sleep study as a single clickable row with a status icon, the patient's name
 * and phone, a date link and an action link. OpenSleepStudy or ImportSleepStudy stores the file
 * name and transaction in the base class, then picks the icon, captions and click handlers from
 * which dates are set. The link clicks reread the study from FileName and work through the shared
 * Global state to resume a case, export EDF data, or open a report PDF. When that PDF is not
 * already on disk, a background ReportRequest downloads it. Hover handlers switch the row
 * background between white and AliceBlue.
 */
namespace SolroTia.UI;

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Net;
using System.Threading;
using System.Windows.Forms;
using DalroLor;
using My.Resources;
using PatientSafety;
using PatientSafety.HttpClient;
using PatientSafety.HttpClient.Models;

public class ucSleepStudySmallIconView : ucPatientSleepStudy
{
	/// <summary>
	/// Owns the context menu, which is created with this container, so disposing the container in
	/// Dispose also releases the menu.
	/// </summary>
	private IContainer components = null;

	private Label patientName;

	/// <summary>
	/// Shows Patient.Phone; OpenSleepStudy also uses its background to flag a near due date.
	/// </summary>
	private Label labelFax;

	private LinkLabel patientLink;

	private LinkLabel dataLink;

	private PictureBox patientPicture;

	private ContextMenuStrip contextMenu;

	private ToolStripMenuItem exportEDFToolStripMenuItem;

	private ToolStripMenuItem exportCompumedicToolStripMenuItem;

	private ToolStripMenuItem deleteSleepStudyToolStripMenuItem;


    /// <summary>
    /// Passes the oximeter to the base control; the parameterless constructor below builds the same
    /// row without one.
    /// </summary>
    public ucSleepStudySmallIconView(IOximeter pulseOx) : base(pulseOx) => InitializeComponent();

    public ucSleepStudySmallIconView() => InitializeComponent();

    /// <summary>
    /// Picks one of three row states. With no patient, the row shows the crashed icon and a
    /// disabled date link. With no start time, clicking the date edits the patient and the action
    /// resumes the case. With a recorded study, the date is plain text and the action exports.
    /// </summary>
    public override void OpenSleepStudy(SleepTransactionData transaction, string transactionFileName) {
        FileName = transactionFileName;
        TransactionData = transaction;

        // With no patient, the name and phone labels keep whatever text they had, and the due-date
        // check at the end is skipped.
        if (TransactionData == null || TransactionData.Patient == null) {
            patientPicture.Image = Resources.icon_crashed;
            // DateTime.MinValue means unset and is shown as an empty caption.
            patientLink.Text = TransactionData == null || TransactionData.UploadedLastDateTime == DateTime.MinValue ? string.Empty : TransactionData.UploadedLastDateTime.ToShortDateString();
            patientLink.Enabled = false;
            dataLink.Text = Resources.FileCaption;
        }
        else {
            patientName.Text = string.Format(Resources.PatientNameFormat, TransactionData.Patient.NameFirst, TransactionData.Patient.NameLast);
            labelFax.Text = TransactionData.Patient.Phone;
            // An unset StartTime is treated as incomplete, so the two export items are hidden and
            // the action link resumes the case.
            if (TransactionData.StartTime == DateTime.MinValue) {
                // Index 0 and 1 are the EDF and Compumedic items, by AddRange order; reordering
                // the menu changes what gets hidden.
                contextMenu.Items[0].Visible = false;
                contextMenu.Items[1].Visible = false;
                patientPicture.Image = Resources.icon_data_is_incomplete;
                patientLink.Text = Resources.Specialist_Input;
                // Remove before add so repeated OpenSleepStudy calls on one control leave exactly one
                // handler attached.
                patientLink.Click -= Link_MouseClick;
                patientLink.Click += Link_MouseClick;
                dataLink.Text = Resources.ResumeCase;
            }
            else {
                // Shown again explicitly because an earlier call on the same control may have
                // hidden them.
                contextMenu.Items[0].Visible = true;
                contextMenu.Items[1].Visible = true;
                patientPicture.Image = Resources.icon_have_transaction;
                patientLink.Text = TransactionData.StartTime == DateTime.MinValue ? string.Empty : TransactionData.StartTime.ToShortDateString();
                // Drops the handler attached in InitializeComponent, so the date caption does
                // nothing when clicked.
                patientLink.Click -= Link_MouseClick;
                // Black colors and no underline make the date look like plain text rather than a
                // link.
                patientLink.ActiveLinkColor = Color.Black;
                patientLink.LinkColor = Color.Black;
                patientLink.LinkBehavior = LinkBehavior.NeverUnderline;
                dataLink.Text = Resources.ExportSleepStudy;
            }

            // Pink from three days before the due time onward. Due on the 10th at 09:00, it turns
            // pink after the 7th at 09:00 and stays pink once overdue.
            if (TransactionData.RequiredByDateTime != DateTime.MinValue && TransactionData.RequiredByDateTime - new TimeSpan(3, 0, 0, 0) < DateTime.Now) {
                labelFax.BackColor = Color.Pink;
            }
        } 
    }

	/// <summary>
	/// Fills the row from a (file name, transaction) pair. Unlike OpenSleepStudy, it leaves the
	/// context menu and the pink warning alone. It sets the icon only when an upload time exists,
	/// so otherwise the icon from InitializeComponent or an earlier call stays.
	/// </summary>
	public override void ImportSleepStudy(KeyValuePair<string, SleepTransactionData> pair)
	{
		FileName = pair.Key;
		TransactionData = pair.Value;

		if (TransactionData != null && TransactionData.Patient != null)
		{
			patientName.Text = string.Format(Resources.PatientNameFormat, TransactionData.Patient.NameFirst, TransactionData.Patient.NameLast);
			labelFax.Text = TransactionData.Patient.Phone;
		}
		else
		{
			patientName.Text = Resources.StringZeroValue;
			labelFax.Text = Resources.StringZeroValue;
		}

		// A set upload time switches the caption to Web_Output, so a click goes to ViewReport.
		if (TransactionData.UploadedLastDateTime != DateTime.MinValue)
		{
			patientPicture.Image = Resources.icon_data_is_stored_on_server;
			dataLink.Text = Resources.Web_Output;
		}
		// Unlike OpenSleepStudy, the start time is formatted with Resources.Log_DateTime_Format
		// rather than the short date pattern.
		patientLink.Text = TransactionData.StartTime == DateTime.MinValue ? string.Empty : TransactionData.StartTime.ToString(Resources.Log_DateTime_Format);
		// Detaching the edit handler leaves the date caption inert, as in the recorded-study
		// state.
		patientLink.Click -= Link_MouseClick;
		patientLink.ActiveLinkColor = Color.Black;
		patientLink.LinkColor = Color.Black;
		patientLink.LinkBehavior = LinkBehavior.NeverUnderline;
	}

	/// <summary>
	/// Despite its name, this sets white; InitializeComponent wires it to dataLink's MouseLeave, so
	/// leaving the action link clears the highlight.
	/// </summary>
	public void ucPatientSleepStudy_MouseEnter(object sender, EventArgs e)
	{
		BackColor = Color.White;
	}

	/// <summary>
	/// Wired to MouseLeave of patientLink and patientPicture.
	/// </summary>
	public void ucPatientSleepStudy_MouseLeave(object sender, EventArgs e)
	{
		BackColor = Color.White;
	}

	public void ucPatientSleepStudyGetFocus(object sender, EventArgs e)
	{
		BackColor = Color.White;
	}

	/// <summary>
	/// Wired to MouseEnter of both links and the picture, highlighting the row while the pointer is
	/// over them.
	/// </summary>
	public void ucPatientSleepStudyMouseOver(object sender, EventArgs e)
	{
		BackColor = Color.AliceBlue;
	}

	/// <summary>
	/// Wired to MouseEnter of the row itself and of the name and phone labels.
	/// </summary>
	public void ucPatientSleepStudyMouseEnter(object sender, EventArgs e)
	{
		BackColor = Color.AliceBlue;
	}

	public void ucPatientSleepStudyMouseClick(object sender, EventArgs e)
	{
		BackColor = Color.AliceBlue;
	}

	protected void ucPatientSleepStudyGotFocus(object sender, EventArgs e)
	{
		BackColor = Color.AliceBlue;
	}

	/// <summary>
	/// Wired to MouseLeave of the row and of the name and phone labels.
	/// </summary>
	protected void ucPatientSleepStudyLeave(object sender, EventArgs e)
	{
		BackColor = Color.White;
	}

	/// <summary>
	/// Attached to patientLink in InitializeComponent; OpenSleepStudy keeps it only for incomplete
	/// studies, while the recorded and imported states detach it.
	/// </summary>
	private void Link_MouseClick(object sender, EventArgs e)
	{
		RaiseEditPatient();
	}

	private void dataLink_MouseClick(object sender, EventArgs e)
	{
		// The caption doubles as the action selector: OpenSleepStudy sets it from the same resource
		// strings compared here, so editing one of those strings changes both the label and which
		// branch runs.
		if (dataLink.Text == Resources.ResumeCase)
		{
			try
			{
                // Loads a fresh copy from disk into Global.SleepTransactionData instead of reusing
                // TransactionData, then records the file as the active study path.
                string serializedObject = Global.GetSerializedObject(FileName);
				Global.SleepTransactionData = Global.DeserializeObject(serializedObject, typeof(SleepTransactionData)) as SleepTransactionData;
				Global.studyedffilepath = FileName;
				Global.SleepTransactionData.Id_Organization = Global.AppConfig.DefaultOrganization_ID;
			}
			catch (Exception ex)
			{
				// Failures are written to the log between two block markers and are not shown to
				// the user.
				Log.EnterLogBlock();
				Log.AddNewLogEntry(Resources.ExceptionLabel + ex.Message);
				Log.AddNewLogEntry(Resources.StackTraceLabel + Environment.NewLine + Environment.NewLine + ex.StackTrace);
				Log.EnterLogBlock();
			}
			// Runs whether or not the try block failed, so the list is rebuilt either way.
			Global.DocumentViewer.CreatePatientRecordControls();
		}
		if (dataLink.Text == Resources.Web_Output)
		{
			ViewReport(sender, e);
		}
		else if (dataLink.Text == Resources.ExportSleepStudy)
		{
            // Reloads the study from FileName so the export uses the saved data, then logs the
            // patient name as the opened case.
            string serializedObject = Global.GetSerializedObject(FileName);
			Global.SleepTransactionData = Global.DeserializeObject(serializedObject, typeof(SleepTransactionData)) as SleepTransactionData;
			Log.AddNewLogEntry(Resources.OpenCase + Global.SleepTransactionData.Patient.NameFirst + Resources.Space + Global.SleepTransactionData.Patient.NameLast);
			// The settings file is made active before the organization ID is set on
			// Global.SleepTransactionData.
			Global.studyedffilepath = FileName;
			Global.SleepTransactionData.Id_Organization = Global.AppConfig.DefaultOrganization_ID;
			// The request number serves as the PID passed to ImportEDF.
			var pidNumber = Global.SleepTransactionData.Patient.RequestNumber;
			var nameFirst = Global.SleepTransactionData.Patient.NameFirst;
			var nameLast = Global.SleepTransactionData.Patient.NameLast;
            // A missing birth date throws here, before any file is written.
            DateTime birthDate = Global.SleepTransactionData.Patient.BirthDate.Value;
			// An empty request number gets a newly created PID.
			if (pidNumber.Equals(string.Empty))
			{
				pidNumber = Global.GetPatientId();
			}
			// The EDF path keeps the study file's folder and base name and swaps only its
			// extension for Resources.EdfExtension.
			ImportEDF(Path.ChangeExtension(Global.studyedffilepath, Resources.EdfExtension), nameFirst, nameLast, pidNumber, birthDate);
			var fileManager = new FileManager();
			// The name passed is the study length as a TimeSpan string, e.g. 22:00 to 05:30 gives
			// "07:30:00".
			fileManager.SaveFile((Global.SleepTransactionData.EndTime - Global.SleepTransactionData.StartTime).ToString(), Global.SleepTransactionData.EDFBytes);
			fileManager.Dispose();
		}
	}

	/// <summary>
	/// Also runs when the status icon is clicked, so the icon and the Web_Output caption open the
	/// same report.
	/// </summary>
	private void ViewReport(object sender, EventArgs e)
	{
		// Both server availability and a signed-in user are needed; with neither, only the
		// authentication message is shown.
		if (Global.checkLogin() && Global.IsUserAuthenticated)
		{
            var request = new ReportRequest();
            string serializedObject = Global.GetSerializedObject(FileName);
            request.transaction = Global.DeserializeObject(serializedObject, typeof(SleepTransactionData)) as SleepTransactionData;
			// The name is built from start time, end time and case GUID, so a report already on
			// disk is opened without contacting the server.
			request.pdfFileName = Global.AppDataPath + request.transaction.StartTime.ToString(Resources.PdfStartTimeFormat) + request.transaction.EndTime.ToString(Resources.PdfEndTimeFormat) + request.transaction.GuidCase.ToString() + Resources.ReportPdfExtension;
			// A report already cached at this path is opened directly with the shell.
			if (new FileInfo(request.pdfFileName).Exists)
			{
				Global.OpenWithShell(request.pdfFileName);
			}
			else
			{
				// The report is fetched on a separate thread so the row stays responsive during
				// the download.
				new Thread(request.CreateReport).Start();
			}
		}
		else
		{
			if (!Global.IsUserAuthenticated)
			{
				MessageBox.Show(Resources.NotAuthenticated);
				return;
			}
			// Reached only when the user is authenticated but checkLogin returned false.
			MessageBox.Show(Resources.Configuration_Settings_Incorrect);
		}
	}

	/// <summary>
	/// Context menu item; ExportAsCif, like ExportAsText and DeleteSleepStudy below, comes from the
	/// base control.
	/// </summary>
	private void ExportEDF_Click(object sender, EventArgs e)
	{
		ExportAsCif();
	}

	private void exportCompumedic_Click(object sender, EventArgs e)
	{
		ExportAsText();
	}

	private void deleteSleepStudyToolStripMenuItem_Click(object sender, EventArgs e)
	{
		DeleteSleepStudy();
	}

	private void contextMenu_Opening(object sender, CancelEventArgs e)
	{
	}

	/// <summary>
	/// Disposes the container, and with it the context menu, before the base control releases its
	/// own resources.
	/// </summary>
	protected override void Dispose(bool disposing)
	{
		if (disposing && components != null)
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	/// <summary>
	/// Builds a 615 by 26 row with, from left to right, the status picture, phone, name, date link
	/// and action link, each with hover handlers. The context menu's item order fixes the indices
	/// that OpenSleepStudy hides.
	/// </summary>
	private void InitializeComponent()
	{
		this.components = new System.ComponentModel.Container();
		this.patientName = new System.Windows.Forms.Label();
		this.labelFax = new System.Windows.Forms.Label();
		this.patientLink = new System.Windows.Forms.LinkLabel();
		this.dataLink = new System.Windows.Forms.LinkLabel();
		this.patientPicture = new System.Windows.Forms.PictureBox();
		this.contextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
		this.exportEDFToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
		this.exportCompumedicToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
		this.deleteSleepStudyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
		((System.ComponentModel.ISupportInitialize)this.patientPicture).BeginInit();
		this.contextMenu.SuspendLayout();
		base.SuspendLayout();
		this.patientName.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right);
		this.patientName.AutoEllipsis = true;
		this.patientName.BackColor = System.Drawing.Color.Transparent;
		this.patientName.Font = new System.Drawing.Font("Segoe UI", 9.75f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, (byte)204);
		this.patientName.Location = new System.Drawing.Point(124, 4);
		this.patientName.Name = "patientName";
		this.patientName.Size = new System.Drawing.Size(200, 19);
		this.patientName.TabIndex = 3;
		this.patientName.Text = "$0";
		this.patientName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
		this.patientName.MouseLeave += new System.EventHandler(this.ucPatientSleepStudyLeave);
		this.patientName.MouseEnter += new System.EventHandler(this.ucPatientSleepStudyMouseEnter);
		this.labelFax.BackColor = System.Drawing.Color.Transparent;
		this.labelFax.Font = new System.Drawing.Font("Segoe UI", 9.75f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, (byte)204);
		this.labelFax.Location = new System.Drawing.Point(31, 4);
		this.labelFax.Name = "labelFax";
		this.labelFax.Size = new System.Drawing.Size(105, 19);
		this.labelFax.TabIndex = 4;
		this.labelFax.Text = "$0";
		this.labelFax.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
		this.labelFax.MouseLeave += new System.EventHandler(this.ucPatientSleepStudyLeave);
		this.labelFax.MouseEnter += new System.EventHandler(this.ucPatientSleepStudyMouseEnter);
		this.patientLink.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
		this.patientLink.BackColor = System.Drawing.Color.Transparent;
		this.patientLink.Font = new System.Drawing.Font("Segoe UI", 9f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, (byte)204);
		this.patientLink.Location = new System.Drawing.Point(321, 3);
		this.patientLink.Name = "patientLink";
		this.patientLink.Size = new System.Drawing.Size(170, 20);
		this.patientLink.TabIndex = 5;
		this.patientLink.TabStop = true;
		this.patientLink.Text = Resources.Specialist_Input;
		this.patientLink.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
		this.patientLink.MouseLeave += new System.EventHandler(this.ucPatientSleepStudy_MouseLeave);
		this.patientLink.Click += new System.EventHandler(this.Link_MouseClick);
		this.patientLink.MouseEnter += new System.EventHandler(this.ucPatientSleepStudyMouseOver);
		this.dataLink.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
		this.dataLink.BackColor = System.Drawing.Color.Transparent;
		this.dataLink.Font = new System.Drawing.Font("Segoe UI", 9f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, (byte)204);
		this.dataLink.Location = new System.Drawing.Point(497, 3);
		this.dataLink.Name = "dataLink";
		this.dataLink.Size = new System.Drawing.Size(81, 20);
		this.dataLink.TabIndex = 6;
		this.dataLink.TabStop = true;
		this.dataLink.Text = "$0";
		this.dataLink.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
		this.dataLink.MouseLeave += new System.EventHandler(this.ucPatientSleepStudy_MouseEnter);
		this.dataLink.Click += new System.EventHandler(this.dataLink_MouseClick);
		this.dataLink.MouseEnter += new System.EventHandler(this.ucPatientSleepStudyMouseOver);
		this.patientPicture.Cursor = System.Windows.Forms.Cursors.Hand;
		this.patientPicture.Image = My.Resources.Resources.icon_data_is_incomplete;
		this.patientPicture.Location = new System.Drawing.Point(1, 1);
		this.patientPicture.Name = "patientPicture";
		this.patientPicture.Size = new System.Drawing.Size(24, 24);
		this.patientPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
		this.patientPicture.TabIndex = 7;
		this.patientPicture.TabStop = false;
		this.patientPicture.MouseLeave += new System.EventHandler(this.ucPatientSleepStudy_MouseLeave);
		this.patientPicture.Click += new System.EventHandler(this.ViewReport);
		this.patientPicture.MouseEnter += new System.EventHandler(this.ucPatientSleepStudyMouseOver);
		this.contextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[]
		{
			this.exportEDFToolStripMenuItem,
			this.exportCompumedicToolStripMenuItem,
			this.deleteSleepStudyToolStripMenuItem
		});
		this.contextMenu.Name = "contextmenuSelectedAction";
		this.contextMenu.Size = new System.Drawing.Size(184, 70);
		this.contextMenu.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenu_Opening);
		this.exportEDFToolStripMenuItem.Name = "exportEDFtoolStripMenuItem";
		this.exportEDFToolStripMenuItem.Size = new System.Drawing.Size(183, 22);
		this.exportEDFToolStripMenuItem.Text = "Export to &EDF";
		this.exportEDFToolStripMenuItem.Click += new System.EventHandler(this.ExportEDF_Click);
		this.exportCompumedicToolStripMenuItem.Name = "exportCompumedicToolStripMenuItem";
		this.exportCompumedicToolStripMenuItem.Size = new System.Drawing.Size(183, 22);
		this.exportCompumedicToolStripMenuItem.Text = "Export to &Compumedic";
		this.exportCompumedicToolStripMenuItem.Click += new System.EventHandler(this.exportCompumedic_Click);
		this.deleteSleepStudyToolStripMenuItem.Name = "deleteSleepStudyToolStripMenuItem";
		this.deleteSleepStudyToolStripMenuItem.Size = new System.Drawing.Size(183, 22);
		this.deleteSleepStudyToolStripMenuItem.Text = "&Delete";
		this.deleteSleepStudyToolStripMenuItem.Click += new System.EventHandler(this.deleteSleepStudyToolStripMenuItem_Click);
		base.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
		base.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.BackColor = System.Drawing.Color.White;
		this.ContextMenuStrip = this.contextMenu;
		base.Controls.Add(this.patientPicture);
		base.Controls.Add(this.labelFax);
		base.Controls.Add(this.patientName);
		base.Controls.Add(this.dataLink);
		base.Controls.Add(this.patientLink);
		this.Cursor = System.Windows.Forms.Cursors.Hand;
		base.Name = "ucPatientSleepStudy";
		base.Size = new System.Drawing.Size(615, 26);
		this.MouseLeave += new System.EventHandler(this.ucPatientSleepStudyLeave);
		this.MouseEnter += new System.EventHandler(this.ucPatientSleepStudyMouseEnter);
		((System.ComponentModel.ISupportInitialize)this.patientPicture).EndInit();
		this.contextMenu.ResumeLayout(false);
		base.ResumeLayout(false);
	}

    /// <summary>
    /// Carries the transaction and target path to the worker thread; both are set before the thread
    /// starts.
    /// </summary>
    private sealed class ReportRequest
    {
        /// <summary>
        /// Deserialized from the study file on the UI thread; the worker reads only its GuidCase.
        /// </summary>
        public SleepTransactionData transaction;

        /// <summary>
        /// Target path starting with Global.AppDataPath, set by ViewReport; the same path is opened
        /// after the download.
        /// </summary>
        public string pdfFileName;

        /// <summary>
        /// Runs on its own thread. It finds the report for the case GUID, asks the server for its
        /// PDF and fetches the bytes, writes them to pdfFileName and opens the file. Only
        /// WebException and ArgumentOutOfRangeException are caught; each shows a message and sends
        /// an error report through ConnectionCenter.
        /// </summary>
        internal void CreateReport()
        {
            try
            {
                // The query has a single parameter, the case GUID under the key
                // Resources.guidCase.
                var parameters = new Dictionary<string, object>{{ Resources.guidCase, transaction.GuidCase }};
                // The first returned report for this case GUID is used.
                var id = ReportManagerHttpClientWrapper.Get<Report>(Global.AppConfig.Login, Global.AppConfig.Password, Resources.Report, parameters, 100, 0)[0].id;
                // PostPdf is called before GetPdf for the same report id.
                ReportManagerHttpClientWrapper.PostPdf(Global.AppConfig.Login, Global.AppConfig.Password, id.Value);
                var pdf = ReportManagerHttpClientWrapper.GetPdf(Global.AppConfig.Login, Global.AppConfig.Password, id.Value);
                // FileMode.Create replaces any existing file at this path.
                using (var fileStream = new FileStream(pdfFileName, FileMode.Create, FileAccess.Write))
                {
                    fileStream.Write(pdf, 0, pdf.Length);
                }
                Log.AddNewLogEntry(Resources.CreatedPdf + pdfFileName);
                // The file is opened only after the using block has closed the stream, so the
                // shell gets the complete file.
                Global.OpenWithShell(pdfFileName);
            }
            catch (Exception ex) when (ex is WebException || ex is ArgumentOutOfRangeException)
            {
                // The shown message carries the exception text; the team message adds the login,
                // exception and stack trace.
                MessageBox.Show(ex.Message, Resources.WebException, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                var text = Resources.StringZeroValue;
                // Resources.Symbol126 ends the login part and the exception part, with the stack
                // trace last.
                text = text + Resources.UserPasswordWithValue + Global.AppConfig.Login + Resources.Symbol126;
                text = text + Resources.ExceptionLabel + ex.Message + Resources.Symbol126;
                text = text + Resources.StackTraceLabel + Environment.NewLine + Environment.NewLine + ex.StackTrace;
                ConnectionCenter.ReportError(text);
            }
        }
    }
}
