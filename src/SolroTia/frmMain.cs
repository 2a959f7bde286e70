using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using DalroLor;
using SolroTia.UI;

namespace SolroTia
{
    /// <summary>
    /// The main window: the main view (wizard, device panel, stored cases) and the menu.
    /// </summary>
    public class frmMain : Form
    {
        private IContainer components = null;
        private MenuStrip menuStrip1;
        private ToolStripMenuItem fileMenu;
        private ToolStripMenuItem settingsMenuItem;
        private ToolStripMenuItem exitMenuItem;
        private ucMain ucMain1;
        private Timer deviceTimer;

        public frmMain()
        {
            InitializeComponent();
            Global.Main = ucMain1;
        }

        private void OnLoad(object sender, EventArgs e)
        {
            Global.Main.RefreshCaseList();
            Global.FillThePatientCombo(Global.GetPatientNameCombo());
            DetectDevice();
            deviceTimer.Start();
        }

        private void OnDeviceTimerTick(object sender, EventArgs e)
        {
            DetectDevice();
        }

        /// <summary>
        /// Keeps the device panel and the wizard on the first connected oximeter: with -dev the
        /// test oximeter; otherwise the FTDI oximeters, then the serial ones. A device that stops
        /// answering is shown as not connected. Nothing is asked of the device while it downloads.
        /// </summary>
        internal void DetectDevice()
        {
            if (Global.IsDeviceDownloading || (Global.CurrentOximeter != null && Global.CurrentOximeter.IsConnected))
            {
                return;
            }
            if (Global.CurrentOximeter != null)
            {
                Global.CurrentOximeter = null;
                ucMain1.ucDevice1.IsConnected = false;
                ucMain1.ucWizard1.Reload();
            }
            IOximeter device = FindOximeter();
            if (device == null)
            {
                return;
            }
            Global.CurrentOximeter = device;
            ucMain1.ucDevice1.IsConnected = true;
            try
            {
                ucMain1.ucDevice1.DeviceName = device.Description;
                ucMain1.ucDevice1.DeviceSerial = device.SerialNumber;
            }
            catch (NotImplementedException)
            {
                ucMain1.ucDevice1.DeviceSerial = string.Empty;
            }
            var serial = device as Oximetry.OximeterDevice;
            if (serial != null)
            {
                // The serial oximeter lists its recordings once they are downloaded.
                serial.RecordingsUpdated += (s, e) => BeginInvoke((Action)(() => { if (e.Error() == null && Global.CurrentOximeter == serial) LoadRecordings(serial); }));
                serial.StartDevice();
            }
            else
            {
                LoadRecordings(device);
            }
        }

        private void LoadRecordings(IOximeter device)
        {
            ucMain1.ucWizard1.Reload();
            ucMain1.ucWizard1.AddRecording(device.GetRecordings() ?? new List<IOximeterRecording>());
            ucMain1.ucWizard1.LoadRecordingsMatchingCriteria(device);
        }

        private static IOximeter FindOximeter()
        {
            if (Global.DevMode)
            {
                return new TestOximeter();
            }
            var finders = new Func<List<IOximeter>>[] { App.Oximetry.OximeterDevice.FindOximeters, () => new Oximetry.OximeterDevice().LoadOximeters() };
            foreach (Func<List<IOximeter>> find in finders)
            {
                foreach (IOximeter device in find())
                {
                    if (device.IsConnected)
                    {
                        return device;
                    }
                }
            }
            return null;
        }

        private void OnSettingsClick(object sender, EventArgs e)
        {
            using (var settings = new frmSettings())
            {
                settings.ShowDialog(this);
            }
            Global.AppConfig = Global.InitializeConfiguration();
        }

        private void OnExitClick(object sender, EventArgs e)
        {
            Close();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.fileMenu = new System.Windows.Forms.ToolStripMenuItem();
            this.settingsMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.exitMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.ucMain1 = new SolroTia.UI.ucMain();
            this.components = new System.ComponentModel.Container();
            this.deviceTimer = new System.Windows.Forms.Timer(this.components);
            this.menuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.fileMenu });
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.TabIndex = 0;
            // 
            // fileMenu
            // 
            this.fileMenu.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] { this.settingsMenuItem, this.exitMenuItem });
            this.fileMenu.Name = "fileMenu";
            this.fileMenu.Text = "&File";
            // 
            // settingsMenuItem
            // 
            this.settingsMenuItem.Name = "settingsMenuItem";
            this.settingsMenuItem.Text = "&Settings...";
            this.settingsMenuItem.Click += new System.EventHandler(this.OnSettingsClick);
            // 
            // exitMenuItem
            // 
            this.exitMenuItem.Name = "exitMenuItem";
            this.exitMenuItem.Text = "E&xit";
            this.exitMenuItem.Click += new System.EventHandler(this.OnExitClick);
            // 
            // ucMain1
            // 
            this.ucMain1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ucMain1.Name = "ucMain1";
            this.ucMain1.TabIndex = 1;
            // 
            // deviceTimer
            // 
            this.deviceTimer.Interval = 2500;
            this.deviceTimer.Tick += new System.EventHandler(this.OnDeviceTimerTick);
            // 
            // frmMain
            // 
            this.ClientSize = new System.Drawing.Size(1300, 764);
            this.Controls.Add(this.ucMain1);
            this.Controls.Add(this.menuStrip1);
            this.Icon = global::My.Resources.Resources.icomon;
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "frmMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = PatientConnectionResources.APPNAME;
            this.Load += new System.EventHandler(this.OnLoad);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
