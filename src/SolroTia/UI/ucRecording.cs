/*
 * Shows one oximeter recording as a single row with its start time, end time and duration, plus a
 * checkbox the caller can read to see whether the row is selected for import. The constructor
 * fills the labels from the recording and keeps it, so it can be handed back later through
 * Recording.
 */
using System;
using System.Windows.Forms;
using DalroLor;
namespace SolroTia.UI
{
    public class ucRecording : UserControl
    {
        private IOximeterRecording rec;

        private System.ComponentModel.IContainer components = null;
        private CheckBox chkImport;
        private Label lblRecordingStartTime;
        private Label lblRecordingEndTime;
        private Label lblRecordingDuration;

        public ucRecording(IOximeterRecording rec)
        {
            InitializeComponent();
            lblRecordingStartTime.Text = rec.StartTime.ToString(SolroTia.MDI.IDSA_LibWrapper.strings.RecordingDateFormat);
            lblRecordingEndTime.Text = rec.EndTime.ToString(SolroTia.MDI.IDSA_LibWrapper.strings.RecordingDateFormat);
            // Hours come from truncated TotalHours, so long spans are not wrapped into days, while
            // minutes and seconds are the TimeSpan components; for example, 1 day 2:05:09 is
            // formatted with 26, 5 and 9.
            lblRecordingDuration.Text = string.Format(SolroTia.MDI.IDSA_LibWrapper.strings.RecordingDurationFormat, (int)(rec.EndTime - rec.StartTime).TotalHours,(rec.EndTime-rec.StartTime).Minutes,(rec.EndTime-rec.StartTime).Seconds);
            // The field is assigned only after the labels are filled; a null argument throws at
            // the first label, before this line runs.
            this.rec = rec;
        }

        public bool IsChecked
        {
            get { return chkImport.Checked; }
        }


        /// <summary>
        /// returns a IOximeterRecord
        /// </summary>
        public IOximeterRecording Recording
        {
            get
            {
                // Callers get the stored recording or an exception with a localized message, never
                // null.
                if (rec != null)
                {
                    return rec;
                }

                throw new NullReferenceException(SolroTia.MDI.IDSA_LibWrapper.strings.UNABLE_TO_RETURN_A_RECORD_FOR_THIS_CONTROL);
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Only managed components are released here, and only when called from Dispose()
            // rather than from a finalizer.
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
            this.chkImport = new System.Windows.Forms.CheckBox();
            this.lblRecordingStartTime = new System.Windows.Forms.Label();
            this.lblRecordingEndTime = new System.Windows.Forms.Label();
            this.lblRecordingDuration = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // chkImport
            // 
            this.chkImport.AutoSize = true;
            this.chkImport.Location = new System.Drawing.Point(4, 4);
            this.chkImport.Name = SolroTia.MDI.IDSA_LibWrapper.strings.CHECK_COOM_IMPORT;
            this.chkImport.Size = new System.Drawing.Size(15, 14);
            this.chkImport.TabIndex = 0;
            this.chkImport.UseVisualStyleBackColor = true;
            // 
            // lblRecordingStartTime
            // 
            this.lblRecordingStartTime.AutoSize = true;
            this.lblRecordingStartTime.Location = new System.Drawing.Point(39, 4);
            this.lblRecordingStartTime.Name = SolroTia.MDI.IDSA_LibWrapper.strings.LABEL_RECORDING_START_TIME;
            this.lblRecordingStartTime.Size = new System.Drawing.Size(35, 13);
            this.lblRecordingStartTime.TabIndex = 1;
            this.lblRecordingStartTime.Text = SolroTia.MDI.IDSA_LibWrapper.strings.LABEL_END;
            // 
            // lblRecordingEndTime
            // 
            this.lblRecordingEndTime.AutoSize = true;
            this.lblRecordingEndTime.Location = new System.Drawing.Point(187, 5);
            this.lblRecordingEndTime.Name = SolroTia.MDI.IDSA_LibWrapper.strings.LABEL_RECORDING_END_TIME;
            this.lblRecordingEndTime.Size = new System.Drawing.Size(35, 13);
            this.lblRecordingEndTime.TabIndex = 2;
            this.lblRecordingEndTime.Text = SolroTia.MDI.IDSA_LibWrapper.strings.LABEL_END;
            // 
            // lblRecordingDuration
            // 
            this.lblRecordingDuration.AutoSize = true;
            this.lblRecordingDuration.Location = new System.Drawing.Point(353, 5);
            this.lblRecordingDuration.Name = SolroTia.MDI.IDSA_LibWrapper.strings.LABEL_RECORDING_DURATION;
            this.lblRecordingDuration.Size = new System.Drawing.Size(35, 13);
            this.lblRecordingDuration.TabIndex = 3;
            this.lblRecordingDuration.Text = SolroTia.MDI.IDSA_LibWrapper.strings.LABEL_END;
            // 
            // ucRecording
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblRecordingDuration);
            this.Controls.Add(this.lblRecordingEndTime);
            this.Controls.Add(this.lblRecordingStartTime);
            this.Controls.Add(this.chkImport);
            this.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCRECORDING;
            this.Size = new System.Drawing.Size(485, 22);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
