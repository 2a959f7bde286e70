/*
 * Collects patient details and device recordings on one wizard page, then writes the chosen sleep
 * studies to the repository through FileManager. The host adds device recordings with
 * AddRecording, then calls LoadRecordingsMatchingCriteria, which fills the page in one of two
 * views. The criteria view groups recordings into studies with GetStudies and shows one
 * ucWizardDownload row per study. The all-recordings view shows one ucRecording row per recording.
 * Patient edits are copied into Global.SleepTransactionData as they are typed. Both the download
 * button and the EDF import link first check authentication, then validate the patient fields,
 * before anything is written.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using DalroLor;
using System.Windows.Forms;
using PatientSafety;


namespace SolroTia.UI
{
    /// <summary>
    /// Wizard page to enter the patient demographic, select the sleep study recordings
    /// of the connected device and download them to the repository.
    /// </summary>
    public class ucWizard : ucPatientSleepStudy
    {
        public Button downloadButton;
        #region local variable declaration

        /// <summary>
        /// Raw device recordings supplied through AddRecording and RemoveRecording. Reload empties
        /// this list, so recordings must be added again after a reload and before the next load.
        /// </summary>
        private List<IOximeterRecording> recordings = new List<IOximeterRecording>();
        /// <summary>
        /// Set true at the end of LoadRecordingsMatchingCriteria and reset by Reload; exposed
        /// read-only through HasBeenLoaded.
        /// </summary>
        private bool _hasBeenLoaded = false;
        /// <summary>
        /// When false, OnPatientTextChanged does nothing. Callers can then fill the patient fields
        /// without the transaction data or patient id being rewritten.
        /// </summary>
        private bool doFirePatientIdentifierTextChanged = true;
        /// <summary>
        /// The study rows of the criteria view, rebuilt on each criteria load. downloadButton_Click
        /// reads their check boxes to decide which studies to write.
        /// </summary>
        private List<ucWizardDownload> listDownloadControls = new List<ucWizardDownload>();
        /// <summary>
        /// Created in ucWizard_Load, so DataValidation can mark fields only after the page has
        /// loaded.
        /// </summary>
        private ErrorProvider errors;
        private IContainer components;

        public bool EdfUploadRunning = true;

        #endregion

        #region Constructor and Dispose

        public ucWizard()
        {            
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion


        private Panel panelFootnote;
        private Panel panelSleepStudyRecordings;
        /// <summary>
        /// Holds the device status message and the Import EDF link. Each load clears
        /// panelSleepStudyRecordings and so removes it; Reload adds it back and shows it.
        /// </summary>
        private Panel panel2;
        private PictureBox pictureBoxDevice;
        private Label lblDeviceNotConnected;
        private Label lblDeviceWaiting;
        private Label lblWizardSleepStudyHeading;
        private ucWizardDownloadSleepStudyCriteriaPanel ucSleepStudyDeviceRules1;
        private Panel panel1;
        private RadioButton radioButtonShowAllRecordings;
        private RadioButton radioButtonSearchByCriteria;
        private GroupBox boxPatient;
        private Label lblBirthDateFormat;
        private PictureBox pictureBoxPatient;
        internal TextBox txtPFname;
        public Label lblNumberOfSleepStudies;
        /// <summary>
        /// Read-only. Its text is set by OnPatientTextChanged or from the transaction data on load.
        /// Its TextChanged event is also wired to OnPatientTextChanged.
        /// </summary>
        internal TextBox txtPid;
        private Label lblNumberOfSleepStudiesSentence;
        private Label lblPatientLastName;
        internal TextBox txtPLname;
        private Label lblPatientFirstName;
        private Label lblPatientBirthDate;
        private Label lblPatientID;
        private FlowLayoutPanel flowLayoutPanel1;
        private Panel panel3;
        private Label label1;
        private Label label2;
        private Label labelDownloadStatus;
        private ucWizardAllRecordingsInstructionPanel ucSleepStudyRulesForShowAllRecordings1;
        private Label numberOfRecordings;
        private Label numberofRecodingsLabel;
        private LinkLabel linkImportEDF;
        private Button viewReports;
        public TextBox commentsTextbox;
        private Label label3;
        /// <summary>
        /// Starts at 1900-01-01. DataValidation and OnPatientTextChanged both reject that value, so
        /// an untouched picker always blocks download and leaves the patient id empty.
        /// </summary>
        private DateTimePicker dobDateTimePicker;

        /// <summary>
        /// Description: Creates and lays out the controls of the wizard page.
        /// </summary>
        private void InitializeComponent()
        {
            this.labelDownloadStatus = new System.Windows.Forms.Label();
            this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.boxPatient = new System.Windows.Forms.GroupBox();
            this.dobDateTimePicker = new System.Windows.Forms.DateTimePicker();
            this.commentsTextbox = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.lblBirthDateFormat = new System.Windows.Forms.Label();
            this.pictureBoxPatient = new System.Windows.Forms.PictureBox();
            this.txtPFname = new System.Windows.Forms.TextBox();
            this.lblNumberOfSleepStudies = new System.Windows.Forms.Label();
            this.txtPid = new System.Windows.Forms.TextBox();
            this.lblNumberOfSleepStudiesSentence = new System.Windows.Forms.Label();
            this.lblPatientLastName = new System.Windows.Forms.Label();
            this.txtPLname = new System.Windows.Forms.TextBox();
            this.lblPatientFirstName = new System.Windows.Forms.Label();
            this.lblPatientBirthDate = new System.Windows.Forms.Label();
            this.lblPatientID = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.radioButtonShowAllRecordings = new System.Windows.Forms.RadioButton();
            this.radioButtonSearchByCriteria = new System.Windows.Forms.RadioButton();
            this.ucSleepStudyRulesForShowAllRecordings1 = new SolroTia.UI.ucWizardAllRecordingsInstructionPanel();
            this.ucSleepStudyDeviceRules1 = new SolroTia.UI.ucWizardDownloadSleepStudyCriteriaPanel();
            this.panel3 = new System.Windows.Forms.Panel();
            this.numberOfRecordings = new System.Windows.Forms.Label();
            this.numberofRecodingsLabel = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.lblWizardSleepStudyHeading = new System.Windows.Forms.Label();
            this.panelSleepStudyRecordings = new System.Windows.Forms.Panel();
            this.panel2 = new System.Windows.Forms.Panel();
            this.linkImportEDF = new System.Windows.Forms.LinkLabel();
            this.pictureBoxDevice = new System.Windows.Forms.PictureBox();
            this.lblDeviceNotConnected = new System.Windows.Forms.Label();
            this.lblDeviceWaiting = new System.Windows.Forms.Label();
            this.panelFootnote = new System.Windows.Forms.Panel();
            this.viewReports = new System.Windows.Forms.Button();
            this.downloadButton = new System.Windows.Forms.Button();
            this.flowLayoutPanel1.SuspendLayout();
            this.boxPatient.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxPatient)).BeginInit();
            this.panel1.SuspendLayout();
            this.panel3.SuspendLayout();
            this.panelSleepStudyRecordings.SuspendLayout();
            this.panel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxDevice)).BeginInit();
            this.panelFootnote.SuspendLayout();
            this.SuspendLayout();
            // 
            // labelDownloadStatus
            // 
            this.labelDownloadStatus.AutoSize = true;
            this.labelDownloadStatus.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labelDownloadStatus.Location = new System.Drawing.Point(5, 3);
            this.labelDownloadStatus.Name = "labelDownloadStatus";
            this.labelDownloadStatus.Size = new System.Drawing.Size(440, 6);
            this.labelDownloadStatus.TabIndex = 2;
            this.labelDownloadStatus.Text = "Use the following buttons to connect to your device and initiate a download as we" +
    "ll";
            this.labelDownloadStatus.Visible = false;
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.flowLayoutPanel1.Controls.Add(this.boxPatient);
            this.flowLayoutPanel1.Controls.Add(this.panel1);
            this.flowLayoutPanel1.Controls.Add(this.ucSleepStudyRulesForShowAllRecordings1);
            this.flowLayoutPanel1.Controls.Add(this.ucSleepStudyDeviceRules1);
            this.flowLayoutPanel1.Controls.Add(this.panel3);
            this.flowLayoutPanel1.Controls.Add(this.lblWizardSleepStudyHeading);
            this.flowLayoutPanel1.Controls.Add(this.panelSleepStudyRecordings);
            this.flowLayoutPanel1.Controls.Add(this.panelFootnote);
            this.flowLayoutPanel1.Location = new System.Drawing.Point(-1, 4);
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.Size = new System.Drawing.Size(554, 635);
            this.flowLayoutPanel1.TabIndex = 14;
            // 
            // boxPatient
            // 
            this.boxPatient.Controls.Add(this.dobDateTimePicker);
            this.boxPatient.Controls.Add(this.commentsTextbox);
            this.boxPatient.Controls.Add(this.label3);
            this.boxPatient.Controls.Add(this.lblBirthDateFormat);
            this.boxPatient.Controls.Add(this.pictureBoxPatient);
            this.boxPatient.Controls.Add(this.txtPFname);
            this.boxPatient.Controls.Add(this.lblNumberOfSleepStudies);
            this.boxPatient.Controls.Add(this.txtPid);
            this.boxPatient.Controls.Add(this.lblNumberOfSleepStudiesSentence);
            this.boxPatient.Controls.Add(this.lblPatientLastName);
            this.boxPatient.Controls.Add(this.txtPLname);
            this.boxPatient.Controls.Add(this.lblPatientFirstName);
            this.boxPatient.Controls.Add(this.lblPatientBirthDate);
            this.boxPatient.Controls.Add(this.lblPatientID);
            this.boxPatient.Location = new System.Drawing.Point(3, 3);
            this.boxPatient.Name = "boxPatient";
            this.boxPatient.Size = new System.Drawing.Size(548, 163);
            this.boxPatient.TabIndex = 13;
            this.boxPatient.TabStop = false;
            this.boxPatient.Text = "Patient";
            // 
            // dobDateTimePicker
            // 
            this.dobDateTimePicker.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dobDateTimePicker.Location = new System.Drawing.Point(371, 64);
            this.dobDateTimePicker.Name = "dobDateTimePicker";
            this.dobDateTimePicker.Size = new System.Drawing.Size(100, 20);
            this.dobDateTimePicker.TabIndex = 63;
            this.dobDateTimePicker.Value = new System.DateTime(1900, 1, 1, 0, 0, 0, 0);
            this.dobDateTimePicker.ValueChanged += new System.EventHandler(this.OnPatientTextChanged);
            // 
            // commentsTextbox
            // 
            this.commentsTextbox.Location = new System.Drawing.Point(136, 97);
            this.commentsTextbox.MaxLength = 250;
            this.commentsTextbox.Multiline = true;
            this.commentsTextbox.Name = "commentsTextbox";
            this.commentsTextbox.Size = new System.Drawing.Size(335, 32);
            this.commentsTextbox.TabIndex = 9;
            this.commentsTextbox.TextChanged += new System.EventHandler(this.OnPatientTextChanged);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(73, 97);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(59, 13);
            this.label3.TabIndex = 8;
            this.label3.Text = "Comments";
            // 
            // lblBirthDateFormat
            // 
            this.lblBirthDateFormat.AutoSize = true;
            this.lblBirthDateFormat.Font = new System.Drawing.Font("Segoe UI", 6.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblBirthDateFormat.Location = new System.Drawing.Point(257, 98);
            this.lblBirthDateFormat.Name = "lblBirthDateFormat";
            this.lblBirthDateFormat.Size = new System.Drawing.Size(95, 12);
            this.lblBirthDateFormat.TabIndex = 14;
            this.lblBirthDateFormat.Text = "(format DD.MM.YYYY)";
            // 
            // pictureBoxPatient
            // 
            this.pictureBoxPatient.Cursor = System.Windows.Forms.Cursors.Hand;
            this.pictureBoxPatient.Image = global::My.Resources.Resources.Patient;
            this.pictureBoxPatient.Location = new System.Drawing.Point(11, 19);
            this.pictureBoxPatient.Name = "pictureBoxPatient";
            this.pictureBoxPatient.Size = new System.Drawing.Size(54, 54);
            this.pictureBoxPatient.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBoxPatient.TabIndex = 13;
            this.pictureBoxPatient.TabStop = false;
            // 
            // txtPFname
            // 
            this.txtPFname.Location = new System.Drawing.Point(136, 26);
            this.txtPFname.MaxLength = 115;
            this.txtPFname.Name = "txtPFname";
            this.txtPFname.Size = new System.Drawing.Size(120, 20);
            this.txtPFname.TabIndex = 1;
            this.txtPFname.TextChanged += new System.EventHandler(this.OnPatientTextChanged);
            // 
            // lblNumberOfSleepStudies
            // 
            this.lblNumberOfSleepStudies.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblNumberOfSleepStudies.ForeColor = System.Drawing.Color.MediumSlateBlue;
            this.lblNumberOfSleepStudies.Location = new System.Drawing.Point(120, 141);
            this.lblNumberOfSleepStudies.Name = "lblNumberOfSleepStudies";
            this.lblNumberOfSleepStudies.Size = new System.Drawing.Size(33, 20);
            this.lblNumberOfSleepStudies.TabIndex = 11;
            this.lblNumberOfSleepStudies.Text = "0";
            // 
            // txtPid
            // 
            this.txtPid.Location = new System.Drawing.Point(371, 26);
            this.txtPid.Name = "txtPid";
            this.txtPid.ReadOnly = true;
            this.txtPid.Size = new System.Drawing.Size(100, 20);
            this.txtPid.TabIndex = 3;
            this.txtPid.TabStop = false;
            this.txtPid.TextChanged += new System.EventHandler(this.OnPatientTextChanged);
            // 
            // lblNumberOfSleepStudiesSentence
            // 
            this.lblNumberOfSleepStudiesSentence.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblNumberOfSleepStudiesSentence.Location = new System.Drawing.Point(37, 141);
            this.lblNumberOfSleepStudiesSentence.Name = "lblNumberOfSleepStudiesSentence";
            this.lblNumberOfSleepStudiesSentence.Size = new System.Drawing.Size(466, 20);
            this.lblNumberOfSleepStudiesSentence.TabIndex = 10;
            this.lblNumberOfSleepStudiesSentence.Text = "sleep studies match your search:";
            // 
            // lblPatientLastName
            // 
            this.lblPatientLastName.AutoSize = true;
            this.lblPatientLastName.Location = new System.Drawing.Point(69, 55);
            this.lblPatientLastName.Name = "lblPatientLastName";
            this.lblPatientLastName.Size = new System.Drawing.Size(61, 13);
            this.lblPatientLastName.TabIndex = 4;
            this.lblPatientLastName.Text = "Last Name";
            // 
            // txtPLname
            // 
            this.txtPLname.Location = new System.Drawing.Point(136, 52);
            this.txtPLname.MaxLength = 115;
            this.txtPLname.Name = "txtPLname";
            this.txtPLname.Size = new System.Drawing.Size(141, 20);
            this.txtPLname.TabIndex = 5;
            this.txtPLname.TextChanged += new System.EventHandler(this.OnPatientTextChanged);
            // 
            // lblPatientFirstName
            // 
            this.lblPatientFirstName.AutoSize = true;
            this.lblPatientFirstName.Location = new System.Drawing.Point(70, 29);
            this.lblPatientFirstName.Name = "lblPatientFirstName";
            this.lblPatientFirstName.Size = new System.Drawing.Size(60, 13);
            this.lblPatientFirstName.TabIndex = 0;
            this.lblPatientFirstName.Text = "First Name";
            // 
            // lblPatientBirthDate
            // 
            this.lblPatientBirthDate.AutoSize = true;
            this.lblPatientBirthDate.Location = new System.Drawing.Point(308, 70);
            this.lblPatientBirthDate.Name = "lblPatientBirthDate";
            this.lblPatientBirthDate.Size = new System.Drawing.Size(57, 13);
            this.lblPatientBirthDate.TabIndex = 6;
            this.lblPatientBirthDate.Text = "Birth Date";
            // 
            // lblPatientID
            // 
            this.lblPatientID.AutoSize = true;
            this.lblPatientID.Location = new System.Drawing.Point(308, 29);
            this.lblPatientID.Name = "lblPatientID";
            this.lblPatientID.Size = new System.Drawing.Size(57, 13);
            this.lblPatientID.TabIndex = 2;
            this.lblPatientID.Text = "PatientId";
            this.lblPatientID.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.radioButtonShowAllRecordings);
            this.panel1.Controls.Add(this.radioButtonSearchByCriteria);
            this.panel1.Location = new System.Drawing.Point(3, 172);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(548, 25);
            this.panel1.TabIndex = 0;
            // 
            // radioButtonShowAllRecordings
            // 
            this.radioButtonShowAllRecordings.AutoSize = true;
            this.radioButtonShowAllRecordings.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.radioButtonShowAllRecordings.Location = new System.Drawing.Point(377, 4);
            this.radioButtonShowAllRecordings.Name = "radioButtonShowAllRecordings";
            this.radioButtonShowAllRecordings.Size = new System.Drawing.Size(139, 20);
            this.radioButtonShowAllRecordings.TabIndex = 1;
            this.radioButtonShowAllRecordings.Text = "Show all recordings";
            this.radioButtonShowAllRecordings.UseVisualStyleBackColor = true;
            this.radioButtonShowAllRecordings.CheckedChanged += new System.EventHandler(this.OnShowAllRecordingsChecked);
            // 
            // radioButtonSearchByCriteria
            // 
            this.radioButtonSearchByCriteria.AutoSize = true;
            this.radioButtonSearchByCriteria.Checked = true;
            this.radioButtonSearchByCriteria.Font = new System.Drawing.Font("Segoe UI", 9.75F);
            this.radioButtonSearchByCriteria.Location = new System.Drawing.Point(8, 3);
            this.radioButtonSearchByCriteria.Name = "radioButtonSearchByCriteria";
            this.radioButtonSearchByCriteria.Size = new System.Drawing.Size(248, 20);
            this.radioButtonSearchByCriteria.TabIndex = 0;
            this.radioButtonSearchByCriteria.TabStop = true;
            this.radioButtonSearchByCriteria.Text = "Search Device By Sleep Study Rules";
            this.radioButtonSearchByCriteria.UseVisualStyleBackColor = true;
            this.radioButtonSearchByCriteria.CheckedChanged += new System.EventHandler(this.OnSearchByCriteriaChecked);
            // 
            // ucSleepStudyRulesForShowAllRecordings1
            // 
            this.ucSleepStudyRulesForShowAllRecordings1.Location = new System.Drawing.Point(4, 204);
            this.ucSleepStudyRulesForShowAllRecordings1.Margin = new System.Windows.Forms.Padding(4);
            this.ucSleepStudyRulesForShowAllRecordings1.Name = "ucSleepStudyRulesForShowAllRecordings1";
            this.ucSleepStudyRulesForShowAllRecordings1.Size = new System.Drawing.Size(548, 36);
            this.ucSleepStudyRulesForShowAllRecordings1.TabIndex = 1;
            // 
            // ucSleepStudyDeviceRules1
            // 
            this.ucSleepStudyDeviceRules1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(218)))), ((int)(((byte)(241)))), ((int)(((byte)(255)))));
            this.ucSleepStudyDeviceRules1.Location = new System.Drawing.Point(4, 248);
            this.ucSleepStudyDeviceRules1.Margin = new System.Windows.Forms.Padding(4);
            this.ucSleepStudyDeviceRules1.Name = "ucSleepStudyDeviceRules1";
            this.ucSleepStudyDeviceRules1.Size = new System.Drawing.Size(548, 49);
            this.ucSleepStudyDeviceRules1.TabIndex = 2;
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.numberOfRecordings);
            this.panel3.Controls.Add(this.numberofRecodingsLabel);
            this.panel3.Controls.Add(this.label2);
            this.panel3.Controls.Add(this.label1);
            this.panel3.Location = new System.Drawing.Point(3, 304);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(548, 25);
            this.panel3.TabIndex = 3;
            // 
            // numberOfRecordings
            // 
            this.numberOfRecordings.AutoSize = true;
            this.numberOfRecordings.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.numberOfRecordings.Location = new System.Drawing.Point(449, 5);
            this.numberOfRecordings.Name = "numberOfRecordings";
            this.numberOfRecordings.Size = new System.Drawing.Size(0, 16);
            this.numberOfRecordings.TabIndex = 3;
            this.numberOfRecordings.Visible = false;
            // 
            // numberofRecodingsLabel
            // 
            this.numberofRecodingsLabel.AutoSize = true;
            this.numberofRecodingsLabel.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.numberofRecodingsLabel.Location = new System.Drawing.Point(277, 5);
            this.numberofRecodingsLabel.Name = "numberofRecodingsLabel";
            this.numberofRecodingsLabel.Size = new System.Drawing.Size(153, 16);
            this.numberofRecodingsLabel.TabIndex = 2;
            this.numberofRecodingsLabel.Text = "Number of Recordings: ";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(5, 3);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(121, 19);
            this.label2.TabIndex = 0;
            this.label2.Text = "Device Recordings";
            this.label2.Visible = false;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(220, 6);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(0, 13);
            this.label1.TabIndex = 1;
            // 
            // lblWizardSleepStudyHeading
            // 
            this.lblWizardSleepStudyHeading.AutoSize = true;
            this.lblWizardSleepStudyHeading.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblWizardSleepStudyHeading.Location = new System.Drawing.Point(3, 332);
            this.lblWizardSleepStudyHeading.Name = "lblWizardSleepStudyHeading";
            this.lblWizardSleepStudyHeading.Size = new System.Drawing.Size(427, 20);
            this.lblWizardSleepStudyHeading.TabIndex = 5;
            this.lblWizardSleepStudyHeading.Text = "Sleep Study Recordings that match the above criteria";
            // 
            // panelSleepStudyRecordings
            // 
            this.panelSleepStudyRecordings.AutoScroll = true;
            this.panelSleepStudyRecordings.Controls.Add(this.panel2);
            this.panelSleepStudyRecordings.Location = new System.Drawing.Point(3, 355);
            this.panelSleepStudyRecordings.Name = "panelSleepStudyRecordings";
            this.panelSleepStudyRecordings.Size = new System.Drawing.Size(548, 240);
            this.panelSleepStudyRecordings.TabIndex = 4;
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.linkImportEDF);
            this.panel2.Controls.Add(this.pictureBoxDevice);
            this.panel2.Controls.Add(this.lblDeviceNotConnected);
            this.panel2.Controls.Add(this.lblDeviceWaiting);
            this.panel2.Location = new System.Drawing.Point(160, 14);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(230, 106);
            this.panel2.TabIndex = 0;
            // 
            // linkImportEDF
            // 
            this.linkImportEDF.AutoSize = true;
            this.linkImportEDF.Location = new System.Drawing.Point(85, 64);
            this.linkImportEDF.Name = "linkImportEDF";
            this.linkImportEDF.Size = new System.Drawing.Size(66, 13);
            this.linkImportEDF.TabIndex = 2;
            this.linkImportEDF.TabStop = true;
            this.linkImportEDF.Text = "Import EDF";
            this.linkImportEDF.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkImportEDF_LinkClicked);
            // 
            // pictureBoxDevice
            // 
            this.pictureBoxDevice.Image = global::My.Resources.Resources.Warning;
            this.pictureBoxDevice.Location = new System.Drawing.Point(13, 20);
            this.pictureBoxDevice.Name = "pictureBoxDevice";
            this.pictureBoxDevice.Size = new System.Drawing.Size(65, 60);
            this.pictureBoxDevice.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBoxDevice.TabIndex = 11;
            this.pictureBoxDevice.TabStop = false;
            // 
            // lblDeviceNotConnected
            // 
            this.lblDeviceNotConnected.AutoSize = true;
            this.lblDeviceNotConnected.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.lblDeviceNotConnected.ForeColor = System.Drawing.Color.Red;
            this.lblDeviceNotConnected.Location = new System.Drawing.Point(81, 42);
            this.lblDeviceNotConnected.Name = "lblDeviceNotConnected";
            this.lblDeviceNotConnected.Size = new System.Drawing.Size(112, 18);
            this.lblDeviceNotConnected.TabIndex = 1;
            this.lblDeviceNotConnected.Text = "not connected";
            // 
            // lblDeviceWaiting
            // 
            this.lblDeviceWaiting.AutoSize = true;
            this.lblDeviceWaiting.Font = new System.Drawing.Font("Segoe UI", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.lblDeviceWaiting.Location = new System.Drawing.Point(81, 20);
            this.lblDeviceWaiting.Name = "lblDeviceWaiting";
            this.lblDeviceWaiting.Size = new System.Drawing.Size(147, 18);
            this.lblDeviceWaiting.TabIndex = 0;
            this.lblDeviceWaiting.Text = "Device waiting on...";
            // 
            // panelFootnote
            // 
            this.panelFootnote.Controls.Add(this.viewReports);
            this.panelFootnote.Controls.Add(this.downloadButton);
            this.panelFootnote.Location = new System.Drawing.Point(3, 601);
            this.panelFootnote.Name = "panelFootnote";
            this.panelFootnote.Size = new System.Drawing.Size(548, 40);
            this.panelFootnote.TabIndex = 16;
            // 
            // viewReports
            // 
            this.viewReports.Location = new System.Drawing.Point(334, 14);
            this.viewReports.Name = "viewReports";
            this.viewReports.Size = new System.Drawing.Size(98, 23);
            this.viewReports.TabIndex = 9;
            this.viewReports.Text = "View Reports";
            this.viewReports.UseVisualStyleBackColor = true;
            this.viewReports.Click += new System.EventHandler(this.viewReports_Click);
            // 
            // downloadButton
            // 
            this.downloadButton.Location = new System.Drawing.Point(438, 14);
            this.downloadButton.Name = "downloadButton";
            this.downloadButton.Size = new System.Drawing.Size(107, 23);
            this.downloadButton.TabIndex = 1;
            this.downloadButton.Text = "Download Selected";
            this.downloadButton.UseVisualStyleBackColor = true;
            this.downloadButton.Click += new System.EventHandler(this.downloadButton_Click);
            // 
            // ucWizard
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
            this.AutoScroll = true;
            this.Controls.Add(this.flowLayoutPanel1);
            this.Name = "ucWizard";
            this.Size = new System.Drawing.Size(556, 639);
            this.Load += new System.EventHandler(this.ucWizard_Load);
            this.flowLayoutPanel1.ResumeLayout(false);
            this.flowLayoutPanel1.PerformLayout();
            this.boxPatient.ResumeLayout(false);
            this.boxPatient.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxPatient)).EndInit();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            this.panelSleepStudyRecordings.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxDevice)).EndInit();
            this.panelFootnote.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #region Event Handlers
        /// <summary>
        /// Gives outside code access to the birth date picker, which has no other public access.
        /// </summary>
        public DateTimePicker BirthDatePicker
        {
            get { return dobDateTimePicker; }
        }

        /// <summary>
        /// Lets the host switch off the patient-change handler while it sets the fields itself.
        /// </summary>
        public bool DoFirePatientIdentifierTextChanged
        {
            get { return doFirePatientIdentifierTextChanged; }
            set { doFirePatientIdentifierTextChanged = value; }
        }

        public bool HasBeenLoaded
        {
            get { return _hasBeenLoaded; }
        }

        /// <summary>
        /// This method will be executed when the UI is loaded.
        /// </summary>
        /// <param name="sender">Sender of the event</param>
        /// <param name="e">Event args</param>
        private void ucWizard_Load(object sender, EventArgs e)
        {
            // The recording count strip belongs to the all-recordings view, so it stays hidden
            // until that view is loaded.
            panel3.Visible = false;

            // Seeds the three rule boxes from the saved configuration, so the boxes match the
            // values GetStudies will be given.
            ucSleepStudyDeviceRules1.minDurationTextBox.Text = Global.AppConfig.STUDY_MIN_HR_DURATION.ToString();
            ucSleepStudyDeviceRules1.maxDurationTextBox.Text = Global.AppConfig.STUDY_MAX_HR_DURATION.ToString();
            ucSleepStudyDeviceRules1.txtWithinMinutes.Text = Global.AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS.ToString();

            // Hooks KeyUp on the child panel's text boxes. Each key release in a rule box then
            // validates and reloads through the handlers below.
            ucSleepStudyDeviceRules1.minDurationTextBox.KeyUp += new KeyEventHandler(minDurationTextBox_KeyUp);
            ucSleepStudyDeviceRules1.maxDurationTextBox.KeyUp += new KeyEventHandler(maxDurationTextBox_KeyUp);
            ucSleepStudyDeviceRules1.txtWithinMinutes.KeyUp += new KeyEventHandler(txtWithinMinutes_KeyUp);

            ucSleepStudyRulesForShowAllRecordings1.Visible = false;

            // Pre-fills names and id from an existing transaction. These assignments raise
            // OnPatientTextChanged, which copies the values back and may replace the id.
            if (Global.SleepTransactionData != null && Global.SleepTransactionData.Patient != null)
            {
                txtPFname.Text = Global.SleepTransactionData.Patient.NameFirst;
                txtPid.Text = Global.SleepTransactionData.Patient.RequestNumber;
                txtPLname.Text = Global.SleepTransactionData.Patient.NameLast;
            }

            // Initialize Error Provider
            errors = new ErrorProvider();
            // A zero blink rate with NeverBlink keeps the error icons steady next to the invalid
            // fields.
            errors.BlinkRate = 0;
            errors.BlinkStyle = ErrorBlinkStyle.NeverBlink;
        }

        /// <summary>
        /// This method is called when the page is loaded for the fist time or when the user has requested it.
        /// </summary>
        public void Reload()
        {
            // Clears recordings, rows and displayed controls together, so no stale study can be
            // selected for download. It then restores the waiting panel and marks the page as not
            // loaded.
            recordings.Clear();
            listDownloadControls.Clear();
            panelSleepStudyRecordings.Controls.Clear();

            panelSleepStudyRecordings.Controls.Add(panel2);
            panel2.Visible = true;
            lblNumberOfSleepStudies.Visible = false;
            lblNumberOfSleepStudiesSentence.Visible = false;
            numberOfRecordings.Text = Language.CurrentLanguage.NA;
            _hasBeenLoaded = false;
        }

        #endregion

        #region Sleep study sessions

        /// <summary>
        /// Groups recordings, in list order, into studies and then drops studies outside the
        /// duration range. Each recording longer than 2 seconds is compared with the previous kept
        /// one. It joins the current study when the gap from that recording's end to its start is
        /// over 0 and under keepTogetherCriterion minutes; otherwise it starts a new study. The
        /// result depends on the list order, which is why LoadRecordingsMatchingCriteria sorts
        /// first.
        /// </summary>
        public List<SleepStudy> GetStudies(int keepTogetherCriterion, int minimumDuration, int maximumDuration)
        {
            IOximeterRecording lastRecording = null;
            SleepStudy lastStudy = null;

            List<SleepStudy> sleepStudies = new List<SleepStudy>();

            List<SleepStudy> removeList = new List<SleepStudy>();
            foreach (IOximeterRecording recording in recordings)
            {
                // Recordings of 2 seconds or less are skipped entirely. They also do not become
                // lastRecording, so they never split or join a study.
                if ((recording.EndTime - recording.StartTime) > new TimeSpan(0, 0, 2))
                {
                    if (lastRecording == null) // first item in recording
                    {
                        lastStudy = new SleepStudy();
                        lastStudy.Add(recording);
                        sleepStudies.Add(lastStudy);
                        lastRecording = recording;
                    }
                    else
                    {
                        // Take keepTogetherCriterion 30. A gap of 10 minutes joins the current
                        // study. A gap of exactly 30, of 0, or an overlap (negative gap) starts a
                        // new study.
                        if (((recording.StartTime) - lastRecording.EndTime).TotalMinutes > 0 &&
                            ((recording.StartTime) - lastRecording.EndTime).TotalMinutes < keepTogetherCriterion)
                        {
                            // should be part of the last study
                            lastStudy.Add(recording);
                            lastRecording = recording;
                            continue;
                        }

                        // starting a new study
                        SleepStudy newStudy = new SleepStudy();
                        newStudy.Add(recording);
                        sleepStudies.Add(newStudy);

                        lastRecording = recording;
                        lastStudy = newStudy;
                    }
                }
            }

            foreach (SleepStudy study in sleepStudies)
            {
                // Studies under one minute are dropped first. The rest must lie strictly between
                // the two hour limits. With minimum 2 and maximum 12, a 4-hour study is kept, but
                // studies of exactly 2 or exactly 12 hours are removed.
                if (study.Duration.TotalMinutes < 1)
                {
                    removeList.Add(study);
                }
                else
                    if ((study.Duration.TotalHours <= minimumDuration) || (study.Duration.TotalHours >= maximumDuration))
                        removeList.Add(study);
            }

            // Removal happens in a separate pass because removing from sleepStudies inside its own
            // foreach would throw.
            foreach (SleepStudy study in removeList)
            {
                sleepStudies.Remove(study);
            }
            removeList.Clear();

            return sleepStudies;
        }


        /// <summary>
        /// Rebuilds the recordings panel for whichever radio button is checked, then hides the
        /// waiting panel and marks the page as loaded. The rule boxes are first reset from the
        /// saved configuration. Any unsaved text in them is lost, and only values that
        /// UpdateStudyRules has already stored take effect.
        /// </summary>
        public void LoadRecordingsMatchingCriteria(IOximeter oximeter)
        {
            Color highlightColor = Color.FromArgb(255, 204, 204);

            //This will remove any empty space that if user want juse the with in time textbox or the above two textboxes
            ucSleepStudyDeviceRules1.minDurationTextBox.Text = Global.AppConfig.STUDY_MIN_HR_DURATION.ToString();
            ucSleepStudyDeviceRules1.maxDurationTextBox.Text = Global.AppConfig.STUDY_MAX_HR_DURATION.ToString();
            ucSleepStudyDeviceRules1.txtWithinMinutes.Text = Global.AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS.ToString();

            // These static fields on ucWizardDownload are shared by every download row. They are
            // set here, before any row is created.
            ucWizardDownload.STUDY_MIN_HR_DURATION = Convert.ToInt32(ucSleepStudyDeviceRules1.minDurationTextBox.Text);
            ucWizardDownload.STUDY_MAX_HR_DURATION = Convert.ToInt32(ucSleepStudyDeviceRules1.maxDurationTextBox.Text);
            ucWizardDownload.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS = Convert.ToInt32(ucSleepStudyDeviceRules1.txtWithinMinutes.Text);

            // Uses the recordings' own comparison, which gives GetStudies the order it depends on.
            recordings.Sort();


            if (radioButtonSearchByCriteria.Checked)
            {

                // Passes the configuration values, which equal the text boxes just reset above.
                List<SleepStudy> sleepStudies = GetStudies(Global.AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS, Global.AppConfig.STUDY_MIN_HR_DURATION, Global.AppConfig.STUDY_MAX_HR_DURATION);

                lblNumberOfSleepStudies.Visible = true;
                lblNumberOfSleepStudiesSentence.Visible = true;
                // update with the number of sessions
                lblNumberOfSleepStudies.Text = sleepStudies.Count.ToString();



                // count up the sleep sessions
                panelSleepStudyRecordings.Controls.Clear();
                // Clears the rows together with the panel, so downloadButton_Click never sees rows
                // from an earlier load.
                listDownloadControls.Clear();
                for (int i = 0; i < sleepStudies.Count; i++)
                {
                    ucWizardDownload ucDownload = new ucWizardDownload(oximeter, sleepStudies[i]);
                    // Even-indexed rows get the light blue shade. A study with any recording
                    // flagged HasPotentialDataLoss gets the highlight instead, whatever its index.
                    if (i % 2 == 0)
                    {
                        ucDownload.BackColor = Color.FromArgb(218, 241, 255);
                    }

                    if (sleepStudies[i].Recordings.Where(d => d.HasPotentialDataLoss).FirstOrDefault() != null)
                    {
                        ucDownload.BackColor = highlightColor;
                    }

                    ucDownload.Dock = DockStyle.Top;

                    // Only the last study in the list starts checked. With 3 studies, index 2 is
                    // preselected; with none, nothing is.
                    if (i == sleepStudies.Count - 1)
                    {
                        ucDownload.ckDownload.Checked = true;
                    }

                    listDownloadControls.Add(ucDownload);

                    panelSleepStudyRecordings.Controls.Add(ucDownload);
                }
            }

            // A separate if rather than else. Only one radio button can be checked, so only one
            // branch runs. This branch swaps the criteria controls for the all-recordings
            // controls.
            if (radioButtonShowAllRecordings.Checked)
            {
                lblWizardSleepStudyHeading.Visible = false;
                ucSleepStudyDeviceRules1.Visible = false;
                panelSleepStudyRecordings.Controls.Clear();

                label2.Visible = true;
                panel3.Visible = true;

                numberOfRecordings.Visible = true;
                ucSleepStudyRulesForShowAllRecordings1.Visible = true;

                int recordingsNotMeetingCriteria = 0;

                foreach (IOximeterRecording recording in recordings)
                {
                    // Uses the same 2-second threshold as GetStudies, so both views ignore the
                    // same short recordings.
                    if ((recording.EndTime - recording.StartTime) > new TimeSpan(0, 0, 2))
                    {
                        ucRecording ucRec = new ucRecording(recording);
                        ucRec.Dock = DockStyle.Top;
                        if (recording.HasPotentialDataLoss)
                        {
                            ucRec.BackColor = highlightColor;
                        }
                        panelSleepStudyRecordings.Controls.Add(ucRec);
                    }
                    else
                    {
                        recordingsNotMeetingCriteria++;
                    }

                }
                // Shows only the recordings that got a row. With 5 recordings, one of them lasting
                // 1 second, the label reads 4.
                numberOfRecordings.Text = (recordings.Count - recordingsNotMeetingCriteria).ToString();
            }

            panel2.Visible = false;
            _hasBeenLoaded = true;
        }


        /// <summary>
        /// Download recordings to temp repository
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void downloadButton_Click(object sender, EventArgs e)
        {
            // Stops before any validation or write when authentication fails;
            // CheckUserAuthentication has already shown the reason.
            if (!CheckUserAuthentication())
                return;

            // DownloadCompleted and ImportSucceeded come from the base class and are reset for
            // this attempt.
            DownloadCompleted = false;
            ImportSucceeded = false;
            List<SleepStudy> selectedSleepStudies = new List<SleepStudy>();

            // Data Validation
            try
            {
                // DataValidation throws when a field is invalid. The ErrorProvider marks already
                // show the problem, so the catch just returns. UpdateTransactionData runs only
                // when validation passes.
                DataValidation();
                UpdateTransactionData();
            }
            catch (Exception)
            {
                return;
            }

            // A repository file name is created once, from the patient's request number. A name
            // that is already set is kept.
            if (string.IsNullOrWhiteSpace(Global.studyedffilepath))
            {
                Global.studyedffilepath = GetUniqueFileName(Global.SleepTransactionData.Patient.RequestNumber);
            }

            FileManager fileManager = new FileManager();

            // In criteria mode every checked row's study is written as a separate study, keyed by
            // its duration text.
            if (radioButtonSearchByCriteria.Checked)
            {
                foreach (ucWizardDownload ctl in listDownloadControls)
                {
                    if (ctl.ckDownload.Checked)
                        selectedSleepStudies.Add(ctl.study);
                }

                if (selectedSleepStudies.Count == 0)
                {
                    MessageBox.Show(Language.CurrentLanguage.NoStudiesSelectedError, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                // for each study, download 'em		
                foreach (SleepStudy study in selectedSleepStudies)
                {
                    fileManager.AddStudy(study.Duration.ToString(), study);
                }
            }
            else
            {
                // In the all-recordings view, every selected recording is merged into a single
                // study. Nothing is written when none is selected or CheckDownloadRange rejects them.
                SleepStudy singleSleepStudy = new SleepStudy();

                // Only ucRecording rows are considered, so other controls in the panel are
                // ignored.
                foreach (Control control in panelSleepStudyRecordings.Controls)
                {
                    if (control is ucRecording)
                        if (((ucRecording)control).IsChecked)
                            singleSleepStudy.Add(((ucRecording)control).Recording);
                }
                if (singleSleepStudy.Count > 0 && CheckDownloadRange(singleSleepStudy.Recordings))
                    fileManager.AddStudy(singleSleepStudy.Duration.ToString(), singleSleepStudy);
                else
                    return;
            }
            // The button stays disabled while WriteFilesToRepository runs, which blocks a second
            // click on this thread.
            downloadButton.Enabled = false;
            fileManager.WriteFilesToRepository();
            downloadButton.Enabled = true;
        }

        /// <summary>
        /// This method is used to validate the patient demographic
        /// </summary>
        private void DataValidation()
        {
            // Checks every field before throwing, so all invalid fields get their error mark in
            // one pass.
            bool isValid = true;
            errors.Clear();
            
            if (txtPFname.Text.Trim() == string.Empty)
            {
                errors.SetError(txtPFname, Language.CurrentLanguage.RequiredField);
                isValid = false;
            }
            if (txtPLname.Text.Trim() == string.Empty)
            {
                errors.SetError(txtPLname, Language.CurrentLanguage.RequiredField);
                isValid = false;
            }
            // The birth date must be strictly later than 1900-01-01 and strictly earlier than now.
            // These are the same bounds OnPatientTextChanged uses before it creates a patient id.
            DateTime minimum = new DateTime(1900, 1, 1);
            if ((dobDateTimePicker.Value <= minimum) || (dobDateTimePicker.Value >= DateTime.Now))
            {
                errors.SetError(dobDateTimePicker, Language.CurrentLanguage.RequiredField); 
                isValid = false;
            
            }
            if (!isValid)
            {
                throw new Exception(Language.CurrentLanguage.PatientDemographicValidation);
            }
        }

        /// <summary>
        /// Validates and stores all three rule boxes, whichever box triggered the call, then saves
        /// the configuration and reloads when a device is connected. A pipe character or the NA
        /// text stops the call before anything is parsed.
        /// </summary>
        private void UpdateStudyRules(TextBox ruleTextBox)
        {
            if (ruleTextBox.Text.Contains("|"))
            {
                MessageBox.Show(Language.CurrentLanguage.CommentMessageCharecter, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                ruleTextBox.Focus();
                return;
            }

            if (ruleTextBox.Text == Language.CurrentLanguage.NA)
                return;

            // Validate if entration is integer or not.
            // Validate HR Min.
            try { Global.AppConfig.STUDY_MIN_HR_DURATION = Int32.Parse(ucSleepStudyDeviceRules1.minDurationTextBox.Text); }
            catch (System.FormatException)
            {
                MessageBox.Show(Language.CurrentLanguage.IntegerTypeMinHRDuration, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                ucSleepStudyDeviceRules1.minDurationTextBox.Text = Global.AppConfig.STUDY_MIN_HR_DURATION.ToString();
                ucSleepStudyDeviceRules1.minDurationTextBox.Focus();
                return;
            }

            // Validate HR Max.
            try { Global.AppConfig.STUDY_MAX_HR_DURATION = Int32.Parse(ucSleepStudyDeviceRules1.maxDurationTextBox.Text); }
            catch (System.FormatException)
            {
                MessageBox.Show(Language.CurrentLanguage.IntegerTypeMaxHRDuration, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK,MessageBoxIcon.Warning);
                ucSleepStudyDeviceRules1.maxDurationTextBox.Text = Global.AppConfig.STUDY_MAX_HR_DURATION.ToString();
                ucSleepStudyDeviceRules1.maxDurationTextBox.Focus();
                return;
            }


            // Validate Keep Studies Within.
            try { Global.AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS = Int32.Parse(ucSleepStudyDeviceRules1.txtWithinMinutes.Text); }
            catch (System.FormatException)
            {
                MessageBox.Show(Language.CurrentLanguage.IntegerTypeKeepStudyIn, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                ucSleepStudyDeviceRules1.txtWithinMinutes.Text = Global.AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS.ToString();
                ucSleepStudyDeviceRules1.txtWithinMinutes.Focus();
                return;
            }


            // Reached only when all three boxes parsed. This persists the rules, then reloads so
            // the study list reflects them.
            Global.SaveAppConfiguration(Global.AppConfig);
            Global.StartUpPath = Global.AppDataPath;
            if (Global.CurrentOximeter != null && Global.CurrentOximeter.IsConnected)
                LoadRecordingsMatchingCriteria(Global.CurrentOximeter);


        }

        /// <summary>
        /// Copies the patient demographic into the transaction data.
        /// </summary>
        private void UpdateTransactionData()
        {
            // Creates the transaction and patient objects on demand, so both can be written even
            // before any earlier step created them.
            if (Global.SleepTransactionData == null)
                Global.SleepTransactionData = new SleepTransactionData();

            if (Global.SleepTransactionData.Patient == null)
                Global.SleepTransactionData.Patient = new Patient();

            Global.SleepTransactionData.Patient.NameFirst = txtPFname.Text.Trim();
            Global.SleepTransactionData.Patient.NameLast = txtPLname.Text.Trim();
            // Line breaks and the Pipe text are replaced with SingleSpace, so the comment is
            // stored as one line.
            Global.SleepTransactionData.Comments = commentsTextbox.Text.Trim().Replace(Environment.NewLine, Language.CurrentLanguage.SingleSpace).Replace(Language.CurrentLanguage.Pipe, Language.CurrentLanguage.SingleSpace);
            Global.SleepTransactionData.Patient.BirthDate = dobDateTimePicker.Value;
            // Asks Global for the patient id at download time, rather than reusing the text shown
            // in txtPid.
            Global.SleepTransactionData.Patient.RequestNumber = Global.GetPatientId();
        }


        /// <summary>
        /// When any text in patient text boxes get changed then this method will be invoked.
        /// </summary>
        /// <param name="sender">Sender of the event</param>
        /// <param name="e">Event args</param>
        private void OnPatientTextChanged(object sender, EventArgs e)
        {
            // Runs on every patient field change unless it is disabled or the screen state is
            // Main. It keeps the transaction data in step with what is typed.
            if (doFirePatientIdentifierTextChanged && Global.ScreenState.Current!=ScreenStates.Main)
            {
                // Update transaction date as it had to be used while uploding the study.
                if (Global.SleepTransactionData == null)
                    Global.SleepTransactionData = new SleepTransactionData();

                if (Global.SleepTransactionData.Patient == null)
                    Global.SleepTransactionData.Patient = new Patient();

                Global.SleepTransactionData.Patient.NameFirst = txtPFname.Text.Trim();
                Global.SleepTransactionData.Patient.NameLast = txtPLname.Text.Trim();
                Global.SleepTransactionData.Comments = commentsTextbox.Text.Trim().Replace(Environment.NewLine, Language.CurrentLanguage.SingleSpace).Replace(Language.CurrentLanguage.Pipe, Language.CurrentLanguage.SingleSpace);
                Global.SleepTransactionData.Patient.BirthDate = dobDateTimePicker.Value;

                // An id is produced only when both names are filled and the birth date is inside
                // the DataValidation bounds. Otherwise the stored id and txtPid are both emptied.
                if(dobDateTimePicker.Value < DateTime.Now && dobDateTimePicker.Value > new DateTime(1900, 1, 1) 
                    && txtPFname.Text.Trim() != string.Empty && txtPLname.Text.Trim() != string.Empty)
                {
                    Global.SleepTransactionData.Patient.RequestNumber = Global.GetPatientId();
                    txtPid.Text = Global.SleepTransactionData.Patient.RequestNumber;
                }
                else
                {
                    Global.SleepTransactionData.Patient.RequestNumber = string.Empty ;
                    txtPid.Text = string.Empty;
                }         

                // Lets the screen state react to the new patient data after each edit.
                Global.ScreenState.Refresh();
            }
        }

        /// <summary>
        /// Reload the recordings of the connected device when the search by criteria option changes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnSearchByCriteriaChecked(object sender, EventArgs e)
        {
            // Reloads for any change of this radio button, whether it became checked or unchecked.
            if (Global.CurrentOximeter != null && Global.CurrentOximeter.IsConnected)
                LoadRecordingsMatchingCriteria(Global.CurrentOximeter);
        }

        /// <summary>
        /// Switch between the criteria view and the all recordings view
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnShowAllRecordingsChecked(object sender, EventArgs e)
        {
            // This handler also runs when the all-recordings button becomes unchecked. That is why
            // it restores the criteria view and saves the current rules when
            // radioButtonSearchByCriteria is checked.
            if (Global.CurrentOximeter != null && Global.CurrentOximeter.IsConnected)
            {
                if (radioButtonSearchByCriteria.Checked)
                {
                    label2.Visible = false;
                    panel3.Visible = false;
                    ucSleepStudyRulesForShowAllRecordings1.Visible = false;
                    ucSleepStudyDeviceRules1.Visible = true;
                    numberOfRecordings.Visible = false;
                    lblWizardSleepStudyHeading.Visible = true;

                    // Save the received Criteria for futher usage.
                    Global.AppConfig.STUDY_MIN_HR_DURATION = Convert.ToInt32(ucSleepStudyDeviceRules1.minDurationTextBox.Text);
                    Global.AppConfig.STUDY_MAX_HR_DURATION = Convert.ToInt32(ucSleepStudyDeviceRules1.maxDurationTextBox.Text);
                    Global.AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS = Convert.ToInt32(ucSleepStudyDeviceRules1.txtWithinMinutes.Text);
                    Global.SaveAppConfiguration(Global.AppConfig);
                    Global.StartUpPath = Global.AppDataPath;

                }
                else 
                    ucSleepStudyRulesForShowAllRecordings1.Visible = true;
            }
            else
            {
                // Without a connected device the view is not switched; only this warning is shown.
                MessageBox.Show(Language.CurrentLanguage.CannotDoOperationSinceDeviceIsNotConnected, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Validates the input characters input by patient for minimum hours duration
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void minDurationTextBox_KeyUp(object sender, KeyEventArgs e)
        {
            // In criteria mode each key release validates, stores and reloads through
            // UpdateStudyRules. In the all-recordings view it only reloads.
            if (radioButtonSearchByCriteria.Checked)
                UpdateStudyRules(ucSleepStudyDeviceRules1.minDurationTextBox);
            else if (Global.CurrentOximeter != null && Global.CurrentOximeter.IsConnected)
                LoadRecordingsMatchingCriteria(Global.CurrentOximeter);
        }


        /// <summary>
        /// Validates the input characters input by patient for maximum hours duration
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void maxDurationTextBox_KeyUp(object sender, KeyEventArgs e)
        {
            // Same routing as the minimum box: validate and store in criteria mode, only reload
            // otherwise.
            if (radioButtonSearchByCriteria.Checked)
                UpdateStudyRules(ucSleepStudyDeviceRules1.maxDurationTextBox);
            else if (Global.CurrentOximeter != null && Global.CurrentOximeter.IsConnected)
                LoadRecordingsMatchingCriteria(Global.CurrentOximeter);

        }

        /// <summary>
        /// Validates the input characters input by patient for hours around an event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtWithinMinutes_KeyUp(object sender, KeyEventArgs e)
        {
            // Same routing for the minutes box, which sets how close recordings must be to stay in
            // one study.
            if (radioButtonSearchByCriteria.Checked)
                UpdateStudyRules(ucSleepStudyDeviceRules1.txtWithinMinutes);
            else if (Global.CurrentOximeter != null && Global.CurrentOximeter.IsConnected)
                LoadRecordingsMatchingCriteria(Global.CurrentOximeter);

        }
        /// <summary>
        /// This method is used to select EDF file.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void linkImportEDF_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Authenticates and validates before the file dialog opens, so the dialog appears only
            // for a complete patient. Validation runs again after the dialog, and
            // UpdateTransactionData follows.
            if (!CheckUserAuthentication())
                return;

            OpenFileDialog fileOpenDialog = new OpenFileDialog();
            fileOpenDialog.Title = Language.CurrentLanguage.EDFBrowseTitle;
            fileOpenDialog.Filter = Language.CurrentLanguage.EDFBrowseFilter;

            try { DataValidation(); }
            catch (Exception)
            {
                return;
            }

            if (fileOpenDialog.ShowDialog() == DialogResult.OK)
            {
                try
                {

                    // Data Validation
                    DataValidation();
                    UpdateTransactionData();
                }
                catch (Exception)
                {
                    return;
                }

                if (string.IsNullOrWhiteSpace(Global.studyedffilepath))
                {
                    Global.studyedffilepath = GetUniqueFileName(Global.SleepTransactionData.Patient.RequestNumber);
                }
                string inputPatientFName = txtPFname.Text.Trim();
                string inputPatientLName = txtPLname.Text.Trim();
                // The patient values given to ImportEDF are read directly from the fields, and the
                // id comes freshly from Global.GetPatientId.
                DateTime inputPatientBirthDate= dobDateTimePicker.Value;
                string inputPatientRequestNumber = Global.GetPatientId();
                
                ImportEDF(fileOpenDialog.FileName, inputPatientFName, inputPatientLName, inputPatientRequestNumber, inputPatientBirthDate);

                FileManager fileManager = new FileManager();
                // The study key is the transaction's end time minus its start time. Its content is
                // the EDF bytes held in the transaction data after ImportEDF.
                fileManager.AddStudy((Global.SleepTransactionData.EndTime - Global.SleepTransactionData.StartTime).ToString(), Global.SleepTransactionData.EDFBytes);
                fileManager.WriteFilesToRepository();
            }
        }

       

        /// <summary>
        /// Open patient report window
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void viewReports_Click(object sender, EventArgs e)
        {
            // Only opens the folder through Global; nothing on this page changes.
            Global.ShowConfigurationFolder();
        }

        #endregion

        #region Methods to add recording

        /// <summary>
        /// Add the recording object to t he recordings list.
        /// </summary>
        /// <param name="recording">The recording object to be added</param>
        public void AddRecording(IOximeterRecording recording)
        {
            // Duplicates are allowed. The display changes only on the next
            // LoadRecordingsMatchingCriteria.
            recordings.Add(recording);
        }

        /// <summary>
        /// Add the recording objet to the recording list.
        /// </summary>
        /// <param name="recordingsList">The recording list to be added</param>
        public void AddRecording(List<IOximeterRecording> recordingsList)
        {
            // Adds each recording in the given order; the list is sorted later, at load time.
            foreach (IOximeterRecording recording in recordingsList)
            {
                recordings.Add(recording);
            }
        }

        #endregion

        #region Methods to Remove the Recordings from the recording list

        /// <summary>
        /// Remove the recording object from the recordings list.
        /// </summary>
        /// <param name="recording">The recording object to remove</param>
        public void RemoveRecording(IOximeterRecording recording)
        {
            // Removes the first entry equal to the argument; nothing happens if it is absent.
            recordings.Remove(recording);
        }

        /// <summary>
        /// Remove the recordings from recordings list.
        /// </summary>
        /// <param name="recordingsList"></param>
        public void RemoveRecording(List<IOximeterRecording> recordingsList)
        {
            // Each item removes at most one matching entry, so a recording added twice needs two
            // removals.
            foreach (IOximeterRecording recording in recordingsList)
            {
                recordings.Remove(recording);
            }
        }

        #endregion


        /// <summary>
        /// Returns true only when the internet check passes, user settings are available and
        /// ValidateUser leaves the user authenticated. Each failure shows its own warning and
        /// returns false.
        /// </summary>
        private bool CheckUserAuthentication()
        {
            bool result = true;

            if (Global.checkInternetConnection())
            {
                if (Global.UserSettingsAvailable)
                {
                    Global.ValidateUser();
                    if (!Global.IsUserAuthenticated)
                    {
                        MessageBox.Show(Language.CurrentLanguage.OperatorAuthenticationFails, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        result = false;
                    }
                }
                else
                {
                    MessageBox.Show(Language.CurrentLanguage.AppPropertyInitilizationError, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    result = false;
                }
            }
            else
            {
                MessageBox.Show(Language.CurrentLanguage.OperatorAuthenticationRequestError, Language.CurrentLanguage.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                result = false;
            }
            return result;
        }

    }
}
