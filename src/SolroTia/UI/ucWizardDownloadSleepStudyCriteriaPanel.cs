/*
 * A criteria panel with three public, length-limited text boxes for the minutes-between-recordings
 * window and the minimum and maximum duration. They sit among disabled, borderless text boxes on
 * the same light blue background, which act as fixed caption text.
 */
using System.Windows.Forms;
using System.Drawing;

namespace SolroTia.UI
{
    public class ucWizardDownloadSleepStudyCriteriaPanel : UserControl
    {
        #region Setup /Takedown
        public ucWizardDownloadSleepStudyCriteriaPanel()
        {
            InitializeComponent();
        }
        private System.ComponentModel.IContainer components = null;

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
            this.txtWithinMinutes = new System.Windows.Forms.TextBox();
            this.minDurationTextBox = new System.Windows.Forms.TextBox();
            this.maxDurationTextBox = new System.Windows.Forms.TextBox();
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.textBox2 = new System.Windows.Forms.TextBox();
            this.textBox3 = new System.Windows.Forms.TextBox();
            this.textBox4 = new System.Windows.Forms.TextBox();
            this.textBox5 = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // txtWithinMinutes
            // 
            this.txtWithinMinutes.Location = new System.Drawing.Point(386, 1);
            this.txtWithinMinutes.MaxLength = 4;
            this.txtWithinMinutes.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TXTWITHINMINUTES;
            this.txtWithinMinutes.Size = new System.Drawing.Size(25, 20);
            this.txtWithinMinutes.TabIndex = 6;
            this.txtWithinMinutes.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TXTMINDURATION;
            // 
            // minDurationTextBox
            // 
            this.minDurationTextBox.Location = new System.Drawing.Point(285, 25);
            this.minDurationTextBox.MaxLength = 3;
            this.minDurationTextBox.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_MINDURATIONTEXTBOX;
            this.minDurationTextBox.Size = new System.Drawing.Size(25, 20);
            this.minDurationTextBox.TabIndex = 8;
            this.minDurationTextBox.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TXTMINDURATION;
            // 
            // maxDurationTextBox
            // 
            this.maxDurationTextBox.Location = new System.Drawing.Point(392, 25);
            this.maxDurationTextBox.MaxLength = 3;
            this.maxDurationTextBox.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_MAXDURATION_TEXTBOX;
            this.maxDurationTextBox.Size = new System.Drawing.Size(26, 20);
            this.maxDurationTextBox.TabIndex = 9;
            this.maxDurationTextBox.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TXTMINDURATION;
            // 
            // textBox1
            // 
            this.textBox1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(218)))), ((int)(((byte)(241)))), ((int)(((byte)(255)))));
            this.textBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox1.Enabled = false;
            this.textBox1.Font = new System.Drawing.Font("Tahoma", 9.75F);
            this.textBox1.ForeColor = System.Drawing.Color.Black;
            this.textBox1.Location = new System.Drawing.Point(35, 4);
            this.textBox1.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX1;
            this.textBox1.Size = new System.Drawing.Size(351, 15);
            this.textBox1.TabIndex = 10;
            this.textBox1.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX1;
            // 
            // textBox2
            // 
            this.textBox2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(218)))), ((int)(((byte)(241)))), ((int)(((byte)(255)))));
            this.textBox2.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox2.Enabled = false;
            this.textBox2.Font = new System.Drawing.Font("Tahoma", 9.75F);
            this.textBox2.ForeColor = System.Drawing.Color.Black;
            this.textBox2.Location = new System.Drawing.Point(412, 4);
            this.textBox2.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX2;
            this.textBox2.Size = new System.Drawing.Size(71, 15);
            this.textBox2.TabIndex = 11;
            this.textBox2.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX2;
            // 
            // textBox3
            // 
            this.textBox3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(218)))), ((int)(((byte)(241)))), ((int)(((byte)(255)))));
            this.textBox3.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox3.Enabled = false;
            this.textBox3.Font = new System.Drawing.Font("Tahoma", 9.75F);
            this.textBox3.ForeColor = System.Drawing.Color.Black;
            this.textBox3.Location = new System.Drawing.Point(36, 28);
            this.textBox3.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX3;
            this.textBox3.Size = new System.Drawing.Size(249, 15);
            this.textBox3.TabIndex = 12;
            this.textBox3.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX3;
            // 
            // textBox4
            // 
            this.textBox4.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(218)))), ((int)(((byte)(241)))), ((int)(((byte)(255)))));
            this.textBox4.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox4.Enabled = false;
            this.textBox4.Font = new System.Drawing.Font("Tahoma", 9.75F);
            this.textBox4.ForeColor = System.Drawing.Color.Black;
            this.textBox4.Location = new System.Drawing.Point(312, 28);
            this.textBox4.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX4;
            this.textBox4.Size = new System.Drawing.Size(77, 15);
            this.textBox4.TabIndex = 13;
            this.textBox4.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX4;
            // 
            // textBox5
            // 
            this.textBox5.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(218)))), ((int)(((byte)(241)))), ((int)(((byte)(255)))));
            this.textBox5.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox5.Enabled = false;
            this.textBox5.Font = new System.Drawing.Font("Tahoma", 9.75F);
            this.textBox5.ForeColor = System.Drawing.Color.Black;
            this.textBox5.Location = new System.Drawing.Point(422, 29);
            this.textBox5.Name = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX5;
            this.textBox5.Size = new System.Drawing.Size(64, 15);
            this.textBox5.TabIndex = 14;
            this.textBox5.Text = SolroTia.MDI.IDSA_LibWrapper.strings.SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL_TEXTBOX5;
            // 
            // ucWizardDownloadSleepStudyCriteriaPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(218)))), ((int)(((byte)(241)))), ((int)(((byte)(255)))));
            this.Controls.Add(this.textBox5);
            this.Controls.Add(this.textBox4);
            this.Controls.Add(this.textBox3);
            this.Controls.Add(this.textBox2);
            this.Controls.Add(this.textBox1);
            this.Controls.Add(this.txtWithinMinutes);
            this.Controls.Add(this.minDurationTextBox);
            this.Controls.Add(this.maxDurationTextBox);
            this.Name = SolroTia.MDI.IDSA_LibWrapper.strings.ROOT_SOLROTIAUI_UCWIZARDDOWNLOADSTUDYBUTTONPANEL;
            this.Size = new System.Drawing.Size(512, 82);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        /// <summary>
        /// Public so the wizard reads the entered values directly; they arrive as strings that the
        /// caller must parse, and MaxLength limits only typed input.
        /// </summary>
        public TextBox txtWithinMinutes;
        public TextBox minDurationTextBox;
        public TextBox maxDurationTextBox;
        private TextBox textBox1;
        private TextBox textBox2;
        private TextBox textBox3;
        private TextBox textBox4;
        private TextBox textBox5;
    }
}
