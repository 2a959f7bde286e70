/*
 * A white caption strip with a bold label at the top left and a 1-pixel-high image line just below
 * it. The Caption property reads and writes the label's text.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace SolroTia.UI
{
    public class ucCaption : UserControl
    {
        public ucCaption()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Caption goes straight to the label, which auto-sizes, so long text widens the label
        /// while the underline image keeps its fixed 293-pixel width.
        /// </summary>
        public string Caption
        {
            get { return label1.Text; }
            set { label1.Text = value; }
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

        private IContainer components;
        private PictureBox pictureBox2;
        private Label label1;

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.label1.Location = new System.Drawing.Point(0, 0);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(473, 19);
            this.label1.TabIndex = 12;
            this.label1.Text = "UCAPTION";
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = global::My.Resources.Resources.greenlineCaption2;
            this.pictureBox2.Location = new System.Drawing.Point(0, 18);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(293, 1);
            this.pictureBox2.TabIndex = 13;
            this.pictureBox2.TabStop = false;
            // 
            // ucCaption
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.pictureBox2);
            this.Controls.Add(this.label1);
            this.Name = "ucCaption";
            this.Size = new System.Drawing.Size(627, 20);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
