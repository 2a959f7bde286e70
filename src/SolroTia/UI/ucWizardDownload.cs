/*
 * One wizard row for a sleep study read from an oximeter, showing the study's date span and
 * duration, a checkbox to select it, and a progress bar. The constructor keeps the study and
 * device, passes the device to the base control, fills the labels and resets the bar to a hidden
 * 0–100 scale. OnDownloadStatus overrides the base handler and turns byte counts into that
 * percentage. Patient text boxes and the date properties are plain holders that callers set and
 * read.
 */
using System;
using System.Windows.Forms;
using DalroLor;
using SolroTia.MDI.IDSA_LibWrapper;

namespace SolroTia.UI
{
    /// <summary>
    /// user control for the display of a sleep study
    /// </summary>
    public class ucWizardDownload : ucPatientSleepStudy
    {
        private DateTime _patientBDate = DateTime.MinValue;
        private DateTime _endTime = DateTime.MinValue;
        /// <summary>
        /// These are static, so each value is shared by every instance and any caller can change it
        /// for all rows.
        /// </summary>
        public static int STUDY_MIN_HR_DURATION = 0;
        public static int STUDY_MAX_HR_DURATION = 32;
        public static int STUDY_MAX_MINUTES_BETWEEN_RECORDINGS = 20;
        public static int numberofstudiestobeuploaded = 0;

        public SleepStudy study;
        /// <summary>
        /// internal variable
        /// </summary>
        private IOximeter _device;
        /// <summary>
        /// ctor
        /// </summary>
        public ucWizardDownload(IOximeter oximeter, SleepStudy study)
        {
            InitializeComponent();
            this.study = study;
            _device = oximeter;
            base.InitializeControl(oximeter);
            // Hours come from truncated TotalHours, so an 8.5-hour study is formatted with 8, 30
            // and the remaining seconds.
            string duration = String.Format(strings.SleepStudyDurationStringFormat, (int)study.Duration.TotalHours, study.Duration.Minutes, study.Duration.Seconds);
            // A study crossing midnight, such as 22:00 to 06:00 next day, shows both dates joined
            // by the separator.
            if (study.Start.Date != study.End.Date)
            {
                lblStudy.Text = study.Start.ToString(strings.StudyDateFormat) + strings.STUDY_DATE_SEPARATOR + study.End.ToString(strings.StudyDateFormat);
            }
            else
            {
                // A same-day study shows its start date followed by the separator alone.
                lblStudy.Text = study.Start.ToString(strings.StudyDateFormat) + strings.STUDY_DATE_SEPARATOR;
            }

            this.lblStudyDuration.Text = duration;
            this.lblStudyRecordingDuration.Text = string.Empty;
            this.lblStudyRecordingTimes.Text = string.Empty;
            
            // The bar is a 0–100 percentage, hidden until a download starts; OnDownloadStatus
            // writes into it.
            progressStudyDownload.Maximum = 100;
            progressStudyDownload.Minimum = 0;
            progressStudyDownload.Step = 1;
            progressStudyDownload.Value = 0;
            progressStudyDownload.Visible = false;
            linkViewReport.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SCORE;
        }


        #region Properties
        /// <summary>
        /// returns whether this sleep study should be downloaded/uploaded
        /// </summary>
        public new bool IsChecked
        {
            // Declared with new, so code holding the control as the base type gets the base
            // IsChecked, not this checkbox.
            get { return ckDownload.Checked; }
        }


        /// <summary>
        /// returns the whole hours for spans longer than one hour
        /// and the whole minutes otherwise
        /// </summary>
        public string TimeSpanToView(TimeSpan ts)
        {
            // The comparison is strict: exactly one hour goes to the minutes branch and shows 60,
            // while 90 minutes shows 1 hour because of truncation.
            if (ts.TotalHours > 1)
            {
                return ((int)ts.TotalHours).ToString() + strings.HOURS;
            }
            else
            {
                return ((int)ts.TotalMinutes).ToString() + strings.MINUTES;
            }

        }

        public string PatientFirstName
        {
            get { return txtPatientFName.Text; }
            set { txtPatientFName.Text = value; }
        }

        public string PatientLastname
        {
            get { return txtPatientLName.Text; }
            set { txtPatientLName.Text = value; }
        }

        public string PatientId
        {
            get { return txtPatientId.Text; }
            set { txtPatientId.Text = value; }
        }


        public DateTime PatientBDate
        {
            // DateTime.MinValue until a caller sets it.
            get { return _patientBDate; }
            set { _patientBDate = value; }
        }

        /// <summary>
        /// EndTime
        /// </summary>
        public DateTime EndTime
        {
            set { _endTime = value; }
            get { return _endTime; }
        }




        /// <summary>
        /// retuns the device this control is associated with
        /// </summary>
        public IOximeter Oximeter
        {
            get { return _device; }
        }


        /// <summary>
        /// gets the text displayed as the sleep study
        /// </summary>
        public string DisplayTime
        {
            get { return lblStudy.Text; }
        }
        #endregion

        #region Properties
        public int ProgressValue
        {
            get { return this.progressStudyDownload.Value; }
            set { this.progressStudyDownload.Value = value; }
        }

        public bool IsProgressComplete()
        {
            // Complete once the value reaches the maximum of 100 set in the constructor.
            return this.progressStudyDownload.Value >= progressStudyDownload.Maximum;
        }
        #endregion

        public override void OnDownloadStatus(object sender, OximeterDownloadStatusEventArgs e)
        {
            // Updates stop once the bar is full, and a zero total is skipped, because dividing by
            // it would give NaN or infinity and Convert.ToInt32 would throw.
            if (IsProgressComplete() == false && e.BytesTotal != 0)
            {
                // For example, 512 of 2048 bytes gives 0.25 × 100, so 25.
                int percent = Convert.ToInt32(Math.Round(((double)(e.BytesRead) / (double)(e.BytesTotal)) * 100));
                // BytesRead must not exceed BytesTotal; a percentage above 100 is outside the
                // bar's range, and the ProgressBar setter throws.
                this.ProgressValue = percent;
            }

            // Processes pending window messages so the bar repaints while the download runs on the
            // UI thread.
            Application.DoEvents();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblStudy = new System.Windows.Forms.Label();
            this.progressStudyDownload = new System.Windows.Forms.ProgressBar();
            this.linkViewReport = new System.Windows.Forms.LinkLabel();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.lblStudyRecordingDuration = new System.Windows.Forms.Label();
            this.txtPatientId = new System.Windows.Forms.TextBox();
            this.txtPatientFName = new System.Windows.Forms.TextBox();
            this.txtPatientLName = new System.Windows.Forms.TextBox();
            this.lblStudyDuration = new System.Windows.Forms.Label();
            this.ckDownload = new System.Windows.Forms.CheckBox();
            this.lblStudyRecordingTimes = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.SuspendLayout();
            // 
            // lblStudy
            // 
            this.lblStudy.Font = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStudy.Location = new System.Drawing.Point(68, 6);
            this.lblStudy.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOAD_LBLSTUDY;
            this.lblStudy.Size = new System.Drawing.Size(236, 19);
            this.lblStudy.TabIndex = 0;
            this.lblStudy.Text = SolroTia.MDI.IDSA_LibWrapper.strings.ultraLabel2;
            // 
            // progressStudyDownload
            // 
            this.progressStudyDownload.Location = new System.Drawing.Point(429, 6);
            this.progressStudyDownload.Name = SolroTia.MDI.IDSA_LibWrapper.strings.PROGRESS_STUDY_DOWNLOAD;
            this.progressStudyDownload.Size = new System.Drawing.Size(125, 23);
            this.progressStudyDownload.TabIndex = 1;
            // 
            // linkViewReport
            // 
            this.linkViewReport.AutoSize = true;
            this.linkViewReport.Enabled = false;
            this.linkViewReport.Location = new System.Drawing.Point(454, 11);
            this.linkViewReport.Name = SolroTia.MDI.IDSA_LibWrapper.strings.LINK_VIEW_REPORT;
            this.linkViewReport.Size = new System.Drawing.Size(73, 13);
            this.linkViewReport.TabIndex = 8;
            this.linkViewReport.TabStop = true;
            this.linkViewReport.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SCORE;
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = global::My.Resources.Resources.Right;
            this.pictureBox2.InitialImage = null;
            this.pictureBox2.Location = new System.Drawing.Point(36, 8);
            this.pictureBox2.Name = SolroTia.MDI.IDSA_LibWrapper.strings.PICTURE_STUDY_STATUS;
            this.pictureBox2.Size = new System.Drawing.Size(25, 21);
            this.pictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox2.TabIndex = 10;
            this.pictureBox2.TabStop = false;
            // 
            // lblStudyRecordingDuration
            // 
            this.lblStudyRecordingDuration.AutoSize = true;
            this.lblStudyRecordingDuration.Location = new System.Drawing.Point(146, 26);
            this.lblStudyRecordingDuration.Name = SolroTia.MDI.IDSA_LibWrapper.strings.LBL_STUDY_RECORDING_DURATION;
            this.lblStudyRecordingDuration.Size = new System.Drawing.Size(133, 13);
            this.lblStudyRecordingDuration.TabIndex = 12;
            this.lblStudyRecordingDuration.Text = SolroTia.MDI.IDSA_LibWrapper.strings.LBL_STUDY_RECORDING_DURATION;
            // 
            // txtPatientId
            // 
            this.txtPatientId.Location = new System.Drawing.Point(65, 26);
            this.txtPatientId.Name = SolroTia.MDI.IDSA_LibWrapper.strings.TXT_PATIENT_ID;
            this.txtPatientId.Size = new System.Drawing.Size(100, 20);
            this.txtPatientId.TabIndex = 2;
            this.txtPatientId.Visible = false;
            // 
            // txtPatientFName
            // 
            this.txtPatientFName.Location = new System.Drawing.Point(171, 26);
            this.txtPatientFName.Name = SolroTia.MDI.IDSA_LibWrapper.strings.TXT_DOWNLOAD_PATIENT_FNAME;
            this.txtPatientFName.Size = new System.Drawing.Size(109, 20);
            this.txtPatientFName.TabIndex = 3;
            this.txtPatientFName.Visible = false;
            // 
            // txtPatientLName
            // 
            this.txtPatientLName.Location = new System.Drawing.Point(286, 25);
            this.txtPatientLName.Name = SolroTia.MDI.IDSA_LibWrapper.strings.TXT_PATIENT_LNAME;
            this.txtPatientLName.Size = new System.Drawing.Size(169, 20);
            this.txtPatientLName.TabIndex = 4;
            this.txtPatientLName.Visible = false;
            // 
            // lblStudyDuration
            // 
            this.lblStudyDuration.AutoSize = true;
            this.lblStudyDuration.Font = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStudyDuration.Location = new System.Drawing.Point(310, 6);
            this.lblStudyDuration.Name = SolroTia.MDI.IDSA_LibWrapper.strings.LBL_STUDY_DURATION;
            this.lblStudyDuration.Size = new System.Drawing.Size(128, 17);
            this.lblStudyDuration.TabIndex = 14;
            this.lblStudyDuration.Text = SolroTia.MDI.IDSA_LibWrapper.strings.LBL_STUDY_DURATION;
            // 
            // ckDownload
            // 
            this.ckDownload.AutoSize = true;
            this.ckDownload.Location = new System.Drawing.Point(10, 11);
            this.ckDownload.Name = SolroTia.MDI.IDSA_LibWrapper.strings.CHECK_DOWNLOAD;
            this.ckDownload.Size = new System.Drawing.Size(15, 14);
            this.ckDownload.TabIndex = 15;
            this.ckDownload.UseVisualStyleBackColor = true;
            // 
            // lblStudyRecordingTimes
            // 
            this.lblStudyRecordingTimes.AutoSize = true;
            this.lblStudyRecordingTimes.Location = new System.Drawing.Point(179, 26);
            this.lblStudyRecordingTimes.Name = SolroTia.MDI.IDSA_LibWrapper.strings.LBL_STUDY_RECORDING_TIMES;
            this.lblStudyRecordingTimes.Size = new System.Drawing.Size(121, 13);
            this.lblStudyRecordingTimes.TabIndex = 16;
            this.lblStudyRecordingTimes.Text = SolroTia.MDI.IDSA_LibWrapper.strings.LBL_STUDY_RECORDING_TIMES;
            // 
            // ucWizardDownload
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblStudyRecordingTimes);
            this.Controls.Add(this.ckDownload);
            this.Controls.Add(this.lblStudyDuration);
            this.Controls.Add(this.lblStudyRecordingDuration);
            this.Controls.Add(this.pictureBox2);
            this.Controls.Add(this.linkViewReport);
            this.Controls.Add(this.txtPatientLName);
            this.Controls.Add(this.txtPatientFName);
            this.Controls.Add(this.txtPatientId);
            this.Controls.Add(this.progressStudyDownload);
            this.Controls.Add(this.lblStudy);
            this.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOAD;
            this.Size = new System.Drawing.Size(577, 36);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.ComponentModel.IContainer components = null;
        private Label lblStudy;
        private ProgressBar progressStudyDownload;
        private LinkLabel linkViewReport;
        private PictureBox pictureBox2;
        private Label lblStudyRecordingDuration;
        private TextBox txtPatientId;
        private TextBox txtPatientFName;
        private TextBox txtPatientLName;
        private Label lblStudyDuration;
        /// <summary>
        /// Internal, so other code in the assembly can read or set the selection directly.
        /// </summary>
        internal CheckBox ckDownload;
        private Label lblStudyRecordingTimes;
    }
}
