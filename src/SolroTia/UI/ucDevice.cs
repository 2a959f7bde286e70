/*
 * Shows a device's name, connection state, date and serial under a ucCaption heading, built on the
 * ucPatientSleepStudy base. Callers push values in through write-only properties. IsConnected
 * drives UpdateConnectionState, which recolors the status label and shows or hides the serial. On
 * disconnect it also restores the default device name and icon.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DalroLor;

namespace SolroTia.UI
{
    public class ucDevice : ucPatientSleepStudy
    {
        /// <summary>
        /// Starts false, which matches the designer's initial red "Not Connected" text, so
        /// assigning false to a fresh control changes nothing on screen.
        /// </summary>
        private bool isConnected;
        private IContainer components;
        private Label labelDevice;
        private Label labelConnected;
        private Label labelDate;
        private Label labelSerial;
        private PictureBox pictureBox2;
        private ucCaption ucCaption1;
        #region FullProperty of _imageDevice

        public PictureBox DeviceImage
        {
            get { return this.pictureBox2; }
        }

        #endregion  // FullProperty of _imageDevice
        #region FullProperty of _deviceName

        public string DeviceName
        {
            set { this.labelDevice.Text = value; }
        }

        #endregion  // FullProperty of _deviceName
        #region FullProperty of _deviceDate

        public DateTime DeviceDate
        {
            set
            {
                // Both parts follow the current culture's short-date and long-time patterns,
                // joined by a single space.
                this.labelDate.Text = value.ToShortDateString() 
                                    + " " 
                                    + value.ToLongTimeString();
            }
        }

        #endregion  // FullProperty of _deviceDate

        #region FullProperty of _deviceSerial

        public string DeviceSerial
        {
            // A value that is empty or only whitespace clears the label. Any other value is shown
            // with a "Serial: " prefix and keeps its original, untrimmed spacing.
            set { this.labelSerial.Text = value.Trim() == string.Empty ? string.Empty : "Serial: " + value; }
        }

        #endregion // FullProperty of _deviceSerial

        #region FullProperty of _IsConnected

        public bool IsConnected
        {
            get { return this.isConnected; }
            set
            {
                // The screen is updated only on an actual change, so setting the same value twice
                // skips UpdateConnectionState.
                if (this.isConnected != value)
                {
                    this.isConnected = value;
                    UpdateConnectionState();
                }
            }
        }
        #endregion

        public ucDevice()
        {
            // This call is required by the Windows Form Designer.
            InitializeComponent();
        }

        /// <summary>
        /// Runs only from the IsConnected setter. The device name and image are reset only on
        /// disconnect; on connect they keep whatever DeviceName and DeviceImage were given.
        /// </summary>
        private void UpdateConnectionState()
        {
            if (isConnected)
            {
                this.labelConnected.ForeColor = Color.Lime;
                this.labelConnected.Text = "Connected";
            }
            else
            {
                this.labelConnected.ForeColor = Color.Red;
                this.labelConnected.Text = "Not Connected";
                this.labelDevice.Text = "No Device";

                this.DeviceImage.Image = global::My.Resources.Resources.oximeter_icon;
            }

            this.labelSerial.Visible = isConnected;
            // The date label is hidden in both states, so this method never shows DeviceDate's
            // text.
            this.labelDate.Visible = false;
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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.ucCaption1 = new SolroTia.UI.ucCaption();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.labelSerial = new System.Windows.Forms.Label();
            this.labelDate = new System.Windows.Forms.Label();
            this.labelConnected = new System.Windows.Forms.Label();
            this.labelDevice = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.SuspendLayout();
            // 
            // ucCaption1
            // 
            this.ucCaption1.BackColor = System.Drawing.Color.White;
            this.ucCaption1.Caption = "Device Information";
            this.ucCaption1.Location = new System.Drawing.Point(-2, 4);
            this.ucCaption1.Name = "ucCaption1";
            this.ucCaption1.Size = new System.Drawing.Size(550, 20);
            this.ucCaption1.TabIndex = 14;
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = global::My.Resources.Resources.oximeter_icon;
            this.pictureBox2.Location = new System.Drawing.Point(0, 26);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(66, 59);
            this.pictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox2.TabIndex = 8;
            this.pictureBox2.TabStop = false;
            // 
            // labelSerial
            // 
            this.labelSerial.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.labelSerial.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.labelSerial.Location = new System.Drawing.Point(424, 49);
            this.labelSerial.Name = "labelSerial";
            this.labelSerial.Size = new System.Drawing.Size(213, 18);
            this.labelSerial.TabIndex = 3;
            this.labelSerial.Text = "Serial: H08457097";
            this.labelSerial.Visible = false;
            // 
            // labelDate
            // 
            this.labelDate.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.labelDate.Location = new System.Drawing.Point(186, 49);
            this.labelDate.Name = "labelDate";
            this.labelDate.Size = new System.Drawing.Size(232, 18);
            this.labelDate.TabIndex = 2;
            this.labelDate.Text = "02/21/2012 3:36:15 PM";
            this.labelDate.Visible = false;
            // 
            // labelConnected
            // 
            this.labelConnected.AutoSize = true;
            this.labelConnected.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.labelConnected.ForeColor = System.Drawing.Color.Red;
            this.labelConnected.Location = new System.Drawing.Point(68, 48);
            this.labelConnected.Name = "labelConnected";
            this.labelConnected.Size = new System.Drawing.Size(112, 18);
            this.labelConnected.TabIndex = 1;
            this.labelConnected.Text = "Not Connected";
            // 
            // labelDevice
            // 
            this.labelDevice.AutoSize = true;
            this.labelDevice.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.labelDevice.Location = new System.Drawing.Point(68, 26);
            this.labelDevice.Name = "labelDevice";
            this.labelDevice.Size = new System.Drawing.Size(147, 18);
            this.labelDevice.TabIndex = 0;
            this.labelDevice.Text = "No Device";
            // 
            // ucDevice
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
            this.BackColor = System.Drawing.Color.White;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.Controls.Add(this.ucCaption1);
            this.Controls.Add(this.pictureBox2);
            this.Controls.Add(this.labelSerial);
            this.Controls.Add(this.labelDate);
            this.Controls.Add(this.labelConnected);
            this.Controls.Add(this.labelDevice);
            this.Name = "ucDevice";
            this.Size = new System.Drawing.Size(672, 86);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
