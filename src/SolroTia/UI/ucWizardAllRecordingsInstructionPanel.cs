/*
 * A fixed instruction banner: one label docked to fill the whole panel, with a light blue
 * background and centered Tahoma text taken from the localized strings resource; there is no state
 * or behaviour beyond building that label.
 */
using System.Windows.Forms;
using System.Drawing;
using SolroTia.MDI.IDSA_LibWrapper;

namespace SolroTia.UI
{
    public class ucWizardAllRecordingsInstructionPanel: UserControl
    {
        #region Setup / Takedown

        public ucWizardAllRecordingsInstructionPanel()
        {
            InitializeComponent();
        }

        private System.ComponentModel.IContainer components = null;
        private Label lblSleepStudyRules;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblSleepStudyRules = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblSleepStudyRules
            // 
            this.lblSleepStudyRules.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(218)))), ((int)(((byte)(241)))), ((int)(((byte)(255)))));
            this.lblSleepStudyRules.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblSleepStudyRules.Font = new System.Drawing.Font("Tahoma", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSleepStudyRules.Location = new System.Drawing.Point(0, 0);
            this.lblSleepStudyRules.Name = SolroTia.MDI.IDSA_LibWrapper.strings.HSK_INTERPRET;
            this.lblSleepStudyRules.Size = new System.Drawing.Size(548, 35);
            this.lblSleepStudyRules.TabIndex = 8;
            this.lblSleepStudyRules.Text = SolroTia.MDI.IDSA_LibWrapper.strings.HSK_RETRIEVES;
            this.lblSleepStudyRules.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // ucWizardAllRecordingsInstructionPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblSleepStudyRules);
            this.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDALLRECORDINGSINSTRUCTIONPANEL;
            this.Size = new System.Drawing.Size(548, 35);
            this.ResumeLayout(false);

        }

        #endregion

    }
}
