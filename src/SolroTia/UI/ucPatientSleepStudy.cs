/*
 * Base control for one sleep-study case. It holds the case's file name and SleepTransactionData,
 * loads the matching EDF bytes from disk on demand, and offers export, delete and download-range
 * checks with their dialogs. Static helpers handle import: ImportEDF reads an EDF file, runs it
 * through three label converters in a fixed order, and resets every signal's physical and digital
 * range. It then fills Global.SleepTransactionData with timing and patient details and hands it to
 * SaveImportedEDF, which picks a file name and writes it through Global.WriteToDisk. Subclasses
 * override the empty virtual hooks, and the event accessors update their delegate fields without
 * locks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.IO;
using Microsoft.VisualBasic;
using DalroLor;
using PatientSafety;
using SolroTia.EDF;

namespace SolroTia.UI
{
    public class ucPatientSleepStudy : UserControl
    {
        /// <summary>
        /// Path of the case file. EDFBytes and DeleteSleepStudy derive the EDF file from it by
        /// swapping the extension, and the raise methods pass it in their event arguments.
        /// </summary>
        private string fileName;
        private byte[] _innerTransactionDataEDFBytes = null;

        /// <summary>
        /// Static, so one value is shared by every instance of this control and its subclasses.
        /// </summary>
        public static bool alreadyImported = false;

        public bool ImportSucceeded = false;
        public bool DownloadCompleted = false;
        
        #region Event handers
        /// <summary>
        /// Backing delegate for OnPatientChangedEvent, changed only through that event's accessors.
        /// </summary>
        private EventHandler OnPatientChanged;

        public string FileName
        {
            get { return this.fileName; }
            set { this.fileName = value; }
        }

        #region Variable of _innerTransactionData
        /// <summary>
        /// Starts as a fresh SleepTransactionData rather than null, so ExportAsCif and
        /// DeleteSleepStudy can read it before anything is assigned.
        /// </summary>
        private SleepTransactionData _innerTransactionData = new SleepTransactionData();
        public SleepTransactionData TransactionData
        {
            get { return this._innerTransactionData; }
            set { this._innerTransactionData = value; }
        }
        #endregion // Variable of _innerTransactionData
        #region Variable of _innerTransactionDataEDFBytes

        /// <summary>
        /// Reads the file beside FileName with the PatientConnectionResources.EXTENSION_EDF extension on first access and
        /// keeps the bytes for later reads. An empty FileName leaves the result null. The setter
        /// ignores the assigned value and only clears the cache, so the next read goes back to
        /// disk.
        /// </summary>
        public byte[] EDFBytes
        {
            get
            {
                // FileName is dereferenced here, so it must be set, even to string.Empty, before
                // the first read; a null FileName makes Equals throw.
                if (_innerTransactionDataEDFBytes == null && !this.FileName.Equals(string.Empty))
                    _innerTransactionDataEDFBytes = File.ReadAllBytes(Path.ChangeExtension(this.FileName, PatientConnectionResources.EXTENSION_EDF));

                return _innerTransactionDataEDFBytes;
            }
            set
            {
                _innerTransactionDataEDFBytes = null;
            }
        }

        #endregion // Variable of _innerTransactionDataEDFBytes
        #region Variable of _OMeter
        /// <summary>
        /// The setter discards its value. The getter always returns Global.CurrentOximeter, whatever was passed
        /// to the constructor.
        /// </summary>
        public IOximeter Oximeter
        {
            get { return Global.CurrentOximeter; }
            set { }
        }
        #endregion // Variable of _OMeter

        public event EventHandler OnPatientChangedEvent
        {
            // Lock-free subscribe: build the combined delegate from a snapshot and store it only
            // if the field still holds that snapshot. If another thread changed the field in
            // between, CompareExchange returns the newer value and the loop retries with it.
            add
            {
                EventHandler expected;
                EventHandler current = this.OnPatientChanged;
                do
                {
                    expected = current;
                    EventHandler updated = (EventHandler)System.Delegate.Combine(expected, value);
                    current = Interlocked.CompareExchange<EventHandler>(ref this.OnPatientChanged, updated, expected);
                }
                while (current != expected);
            }
            // Same retry loop as add, using Delegate.Remove. Removing a handler that is not
            // subscribed leaves the list as it was, and removing the last one sets the field to
            // null.
            remove
            {
                EventHandler expected;
                EventHandler current = this.OnPatientChanged;
                do
                {
                    expected = current;
                    EventHandler updated = (EventHandler)System.Delegate.Remove(expected, value);
                    current = Interlocked.CompareExchange<EventHandler>(ref this.OnPatientChanged, updated, expected);
                }
                while (current != expected);
            }
        }

        private ImportEventHandler OnImport;

        /// <summary>
        /// Add and remove follow the same compare-and-swap pattern as OnPatientChangedEvent.
        /// </summary>
        public event ImportEventHandler OnImportEvent
        {
            add
            {
                ImportEventHandler expected;
                ImportEventHandler current = this.OnImport;
                do
                {
                    expected = current;
                    ImportEventHandler updated = (ImportEventHandler)System.Delegate.Combine(expected, value);
                    current = Interlocked.CompareExchange<ImportEventHandler>(ref this.OnImport, updated, expected);
                }
                while (current != expected);
            }
            remove
            {
                ImportEventHandler expected;
                ImportEventHandler current = this.OnImport;
                do
                {
                    expected = current;
                    ImportEventHandler updated = (ImportEventHandler)System.Delegate.Remove(expected, value);
                    current = Interlocked.CompareExchange<ImportEventHandler>(ref this.OnImport, updated, expected);
                }
                while (current != expected);
            }
        }

        /// <summary>
        /// Invoked by RaiseImportUpload with FileName and an upload flag.
        /// </summary>
        private EditEventHandler OnImportUpload;
        
        public event EditEventHandler OnImportUploadEvent
        {
            add
            {
                EditEventHandler expected;
                EditEventHandler current = this.OnImportUpload;
                do
                {
                    expected = current;
                    EditEventHandler updated = (EditEventHandler)System.Delegate.Combine(expected, value);
                    current = Interlocked.CompareExchange<EditEventHandler>(ref this.OnImportUpload, updated, expected);
                }
                while (current != expected);
            }
            remove
            {
                EditEventHandler expected;
                EditEventHandler current = this.OnImportUpload;
                do
                {
                    expected = current;
                    EditEventHandler updated = (EditEventHandler)System.Delegate.Remove(expected, value);
                    current = Interlocked.CompareExchange<EditEventHandler>(ref this.OnImportUpload, updated, expected);
                }
                while (current != expected);
            }
        }

        /// <summary>
        /// Invoked by RaiseEditPatient with FileName.
        /// </summary>
        private EditPatientEventHandler OnEditPatient;

        public event EditPatientEventHandler OnEditPatientEvent
        {
            add
            {
                EditPatientEventHandler expected;
                EditPatientEventHandler current = this.OnEditPatient;
                do
                {
                    expected = current;
                    EditPatientEventHandler updated = (EditPatientEventHandler)System.Delegate.Combine(expected, value);
                    current = Interlocked.CompareExchange<EditPatientEventHandler>(ref this.OnEditPatient, updated, expected);
                }
                while (current != expected);
            }
            remove
            {
                EditPatientEventHandler expected;
                EditPatientEventHandler current = this.OnEditPatient;
                do
                {
                    expected = current;
                    EditPatientEventHandler updated = (EditPatientEventHandler)System.Delegate.Remove(expected, value);
                    current = Interlocked.CompareExchange<EditPatientEventHandler>(ref this.OnEditPatient, updated, expected);
                }
                while (current != expected);
            }
        }

        #endregion // Event handers
        /// <summary>
        /// Builds no child controls. ucDevice's constructor reaches this one implicitly and runs
        /// its own InitializeComponent.
        /// </summary>
        public ucPatientSleepStudy()
        {
        }
        /// <summary>
        /// The oximeter argument is not stored; Oximeter always comes from Global.CurrentOximeter.
        /// </summary>
        public ucPatientSleepStudy(IOximeter oximeter)
        {
            // This call is required by the Windows Form Designer.
            InitializeComponent();
        }

        /// <summary>
        /// Only names the control; it adds no child controls.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // ucPatientSleepStudy
            // 
            this.Name = "ucPatientSleepStudy";
            this.ResumeLayout(false);

        }

        #region File help functions
        /// <summary>
        /// Flattens a whole path into one file name: the counter, Global.AppDataPath and the name
        /// after Global.StripNonStringData are joined, then \ / : ? become # @ $ %, and AppDataPath
        /// is put in front again. Example with AppDataPath C:\Data\ and a name that stays 123:
        /// 1C:\Data\123.cif becomes 1C$#Data#123.cif, returned as C:\Data\1C$#Data#123.cif.
        /// </summary>
        public static string GetFileName(string applicationName)
        {
            string fileName;
            // The counter is fixed at 1 and no existence check is made, so the same name always
            // yields the same path; GetUniqueFileName is the variant that counts up.
            int index = 1;

            fileName = index + Global.AppDataPath + Global.StripNonStringData(applicationName) + ".cif";

            fileName = fileName.Replace("\\", "#");
            fileName = fileName.Replace("/", "@");
            fileName = fileName.Replace(":", "$");
            fileName = fileName.Replace("?", "%");

            return Global.AppDataPath + fileName;
        }

        /// <summary>
        /// Uses the same scheme, but the leading counter starts at 1 and rises until no case file
        /// (EXTENSION_SLEEP_TRANSACTION_DATA) of that name exists at the moment of the check.
        /// </summary>
        public static string GetUniqueFileName(string applicationName)
        {
            var index = 0;
            string fileName;

            do
            {
                index++;
                fileName = index + Global.AppDataPath + Global.StripNonStringData(applicationName) + ".cif";
                fileName = fileName.Replace("\\", "#");
                fileName = fileName.Replace("/", "@");
                fileName = fileName.Replace(":", "$");
                fileName = fileName.Replace("?", "%");

            } while (File.Exists(Path.ChangeExtension(Global.AppDataPath + fileName, PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA)));

            return Global.AppDataPath + fileName;
        }

        #endregion

        /// <summary>
        /// When Global.studyedffilepath is empty, it becomes a unique name built from the patient's
        /// RequestNumber. For that reason the caller must set RequestNumber first. The return value
        /// is the name with the PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA extension.
        /// </summary>
        public static string SaveImportedEDF(EDFFile _edf)
        {
            // Once set, the path is reused by later calls, so a second import writes to the same
            // file unless Global.studyedffilepath is cleared first.
            if (Global.studyedffilepath == string.Empty)
            {
                Global.studyedffilepath = GetUniqueFileName(Global.SleepTransactionData.Patient.RequestNumber);
            }

            Global.SleepTransactionData.EDFBytes = _edf.getEDFFileBytes();

            Global.WriteToDisk(Global.studyedffilepath, Global.SleepTransactionData);

            return Path.ChangeExtension(Global.studyedffilepath, PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA);
        }

        public static void ImportEDF(string rawDataPath, string firstName, string lastName, string ssn, DateTime birthDate)
        {
            //Create new EDF Object and Parse Physical Max & Min from EDF file.
            EDFFile edfFile = new EDFFile();
            // readFile fills the header and data records from rawDataPath. The converters below
            // change this same object in place and return it.
            edfFile.readFile(rawDataPath);
            // Order matters: each converter sees the labels earlier ones already renamed.
            // ConvertGenericEDF runs last, so its Flow and Plethysmogram checks see labels after
            // the first two converters have renamed them.
            edfFile = ConvertPlethysmogramEDF(edfFile);
            edfFile = ConvertMultiFlowEDF(edfFile);
            edfFile = ConvertGenericEDF(edfFile);
            foreach (EDFSignal signal in edfFile.Header.Signals)
            {
                #region EDF set physical max and min
                // Both extremes start at zero, so the scanned range always contains 0. Samples
                // between 5 and 90 give PhysicalMinimum 0 and PhysicalMaximum 90; samples between
                // -20 and -3 give -20 and 0.
                float physicalmax=0;
                float physicalmin=0;
                foreach (EDFDataRecord record in edfFile.DataRecords)
                {
                    foreach (float d in record[signal.IndexNumberWithLabel])
                    {
                        if(d < physicalmin)
                        {
                            physicalmin = d;
                        }
                        if (d > physicalmax)
                        {
                            physicalmax = d;
                        }
                    }
                }

                // Zero for both means every sample was 0 or there were none, and the header range
                // is then kept. It is rejected when it spans more than 65535 units, because
                // samples go to 16-bit values. Example: a header of -40000 to 40000 spans 80000
                // and throws ApplicationException, ending the import before anything is saved.
                if (physicalmax ==0	& physicalmin ==0) 
                {
                               
                    if(signal.PhysicalMaximum - signal.PhysicalMinimum > 65535)
                    {
                        throw new ApplicationException(signal.ToString() + "Value Range overflowed. Because of float(4 bytes) change to short(2 bytes).\n" +
                                                       "In this case, MaxValue - MinValue must be less than 65535");
                    }
                }
                else
                {
                    signal.PhysicalMinimum = physicalmin;
                    signal.PhysicalMaximum = physicalmax;
                }		
                // Every signal gets the full 16-bit digital range, -32768 to 32767, whichever
                // branch above ran.
                signal.DigitalMinimum = short.MinValue;
                signal.DigitalMaximum = short.MaxValue;
                #endregion	
            }

            Global.SleepTransactionData.CreateTime = DateTime.Now;

            // Each import prepends the text to the existing comments, so importing twice into the
            // same transaction data yields the prefix twice.
            Global.SleepTransactionData.Comments = "Imported EDF. " + Global.SleepTransactionData.Comments;
            Global.SleepTransactionData.StartTime = edfFile.Header.StartDateTime;
            // Duration is record length times record count, in milliseconds. 30-second records and
            // 960 records give 30 × 1000 × 960 = 28,800,000 ms, so EndTime is eight hours after
            // StartTime.
            Global.SleepTransactionData.EndTime = edfFile.Header.StartDateTime.Add(
                new TimeSpan(0, 0, 0, 0, edfFile.Header.DurationOfDataRecordInSeconds * 1000 * edfFile.DataRecords.Count));

            // The ssn argument becomes the patient's RequestNumber, which SaveImportedEDF uses to
            // build a new file name when Global.studyedffilepath is empty. It must therefore be
            // set before the save call below.
            Global.SleepTransactionData.Patient.RequestNumber = ssn;
            Global.SleepTransactionData.Patient.NameLast = lastName;
            Global.SleepTransactionData.Patient.NameFirst = firstName;
            Global.SleepTransactionData.Patient.BirthDate = birthDate;

            SaveImportedEDF(edfFile);
        }

        /// <summary>
        /// Applies only when the header has fewer than three labels containing "Flow" and none
        /// containing "Plethysmogram". Labels are then renamed by lowercase substring tests, and
        /// the first matching test wins. "SpO2 Pulse" becomes SPO2 because the spo2 test comes
        /// first. "Body_Pressure" fails the body-and-position test and reaches the body_pressure
        /// one, becoming PatPress. Labels matching no test keep their names.
        /// </summary>
        private static EDFFile ConvertGenericEDF(EDFFile _edf)
        {
            bool phtechLikeEDFHeader = true;
            int NumOfFlowColumn = 0;

            //Parse Header value
            foreach (EDFSignal signal in _edf.Header.Signals)
            {
                // These detection tests are case-sensitive, unlike the lowercase renaming tests
                // below.
                if (signal.Label.Contains("Flow"))
                {
                    NumOfFlowColumn++;
                    if (NumOfFlowColumn >= 3)
                    {
                        phtechLikeEDFHeader = false;
                        break;
                    }
                }
                if (signal.Label.Contains("Plethysmogram"))
                {
                    phtechLikeEDFHeader = false;
                    break;
                }
            }

            if (phtechLikeEDFHeader)
            {
                foreach (EDFSignal signal in _edf.Header.Signals)
                {
                    if (signal.Label.ToLower().Contains("spo2") ||
                        signal.Label.ToLower().Contains("sao2"))
                    {
                        signal.Label = SignalType.SPO2.ToString();
                    }
                    else if (signal.Label.ToLower().Contains("pulse") ||
                             signal.Label.ToLower().Contains("heart_rate"))
                    {
                        signal.Label = SignalType.Pulse.ToString();
                    }
                    else if (signal.Label.ToLower().Contains("body") &&
                             signal.Label.ToLower().Contains("position"))
                    {
                        signal.Label = "POS";
                    }
                    else if (signal.Label.ToLower().Contains("snore"))
                    {
                        signal.Label = SignalType.Snore.ToString();
                    }
                    else if (signal.Label.ToLower().Contains("body_pressure"))
                    {
                        signal.Label = SignalType.PatPress.ToString();
                    }
                    else if (signal.Label.ToLower().Contains("effort") ||
                             signal.Label.ToLower().Contains("thorax"))
                    {
                        signal.Label = SignalType.Chest.ToString();
                    }
                    else if (signal.Label.ToLower().Trim().Equals("lm"))
                    {
                        signal.Label = SignalType.LEGR.ToString();
                    }
                    else if (signal.Label.ToLower().Contains("sleep"))
                    {
                        signal.Label = SignalType.Sleep.ToString();
                    }
                    else if (signal.Label.ToLower().Contains("erect"))
                    {
                        signal.Label = SignalType.Erect.ToString();
                    }
                }
            }

            return _edf;
        }

        /// <summary>
        /// Applies to headers with three or more labels containing "Flow" (case-sensitive). Each
        /// signal is renamed by the first matching substring test. Flow signals are renamed by
        /// their order: the first, second and third each get a different name, while a fourth or
        /// later keeps its label. Signals matching no test are collected and removed after the
        /// loop, so Header.Signals is not changed while it is being enumerated.
        /// </summary>
        private static SolroTia.EDF.EDFFile ConvertMultiFlowEDF(SolroTia.EDF.EDFFile edfFile)
        {
            bool flowExist = false;
            int flowNum = 0;

            foreach (SolroTia.EDF.EDFSignal signal in edfFile.Header.Signals)
            {
                if (signal.Label.Contains("Flow"))
                {
                    if (++flowNum >= 3)
                    {
                        flowExist = true;
                    }
                }
            }

            if (flowExist)
            {
                // Reset because the counting pass left flowNum at the total number of Flow labels;
                // the renaming pass numbers them again from 1.
                flowNum = 0;

                List<SolroTia.EDF.EDFSignal> deleteList = new List<SolroTia.EDF.EDFSignal>();
                foreach (SolroTia.EDF.EDFSignal signal in edfFile.Header.Signals)
                {
                    if (signal.Label.Contains("nasal_pressure"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.SPO2.ToString();
                    }
                    else if (signal.Label.Contains("sao2"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.Pulse.ToString();
                    }
                    else if (signal.Label.Contains("Flow"))
                    {
                        flowNum++;
                        if (flowNum == 1)
                        {
                            signal.Label = SolroTia.EDF.SignalType.Airflow.ToString();
                        }
                        else if (flowNum == 2)
                        {
                            signal.Label = SolroTia.EDF.SignalType.CAN1.ToString();
                        }
                        else if (flowNum == 3)
                        {
                            signal.Label = "POS";
                        }
                    }
                    else if (signal.Label.Contains("Position"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.Snore.ToString();
                    }
                    else if (signal.Label.Contains("Effort"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.PatPress.ToString();
                    }
                    else if (signal.Label.Contains("spo2"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.Chest.ToString();
                    }
                    else if (signal.Label.Contains("Pulse"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.Sleep.ToString();
                    }
                    else if (signal.Label.Contains("Resp"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.Erect.ToString();
                    }
                    else
                    {
                        // other signals, delete them from the signal list (time, etc)
                        deleteList.Add(signal);
                    }
                }
                foreach (SolroTia.EDF.EDFSignal signal in deleteList)
                {
                    edfFile.deleteSignal(signal);
                }
            }

            return edfFile;
        }

        /// <summary>
        /// Applies when any label contains "Plethysmogram". Signals are renamed by the first
        /// matching case-sensitive substring test; unlike in ConvertMultiFlowEDF, labels matching
        /// none keep their names and stay in the file.
        /// </summary>
        private static SolroTia.EDF.EDFFile ConvertPlethysmogramEDF(SolroTia.EDF.EDFFile edfFile)
        {
            bool apon30007 = false;

            foreach (SolroTia.EDF.EDFSignal signal in edfFile.Header.Signals)
            {
                if (signal.Label.Contains("Plethysmogram"))
                {
                    apon30007 = true;
                }
            }

            if (apon30007)
            {
                foreach (SolroTia.EDF.EDFSignal signal in edfFile.Header.Signals)
                {
                    if (signal.Label.Contains("nasal_pressure"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.SPO2.ToString();
                    }
                    else if (signal.Label.Contains("effort"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.Snore.ToString();
                    }
                    else if (signal.Label.Contains("Plethysmogram"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.Airflow.ToString();
                    }
                    else if (signal.Label.Contains("Flow"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.CAN1.ToString();
                    }
                    else if (signal.Label.Contains("Position"))
                    {
                        signal.Label = SolroTia.EDF.SignalType.LEGR.ToString();
                    }
                }
            }
            return edfFile;
        }

        /// <summary>
        /// Export as CIF to user selected folder and name
        /// </summary>
        public void ExportAsCif()
        {
            FolderBrowserDialog folderDlg = new System.Windows.Forms.FolderBrowserDialog();
            folderDlg.ShowNewFolderButton = true;
            folderDlg.Description = "Export as .cif - Select a directory to export the session to";

            // Nothing is written unless the user confirms a folder with OK.
            if (folderDlg.ShowDialog() == DialogResult.OK)
            {
                string patientName = "NoName";

                // The file name is Last_First, an underscore, StartTime as yyyyMMddHHmmss and
                // .cif; without a Patient, NoName replaces Last_First.
                if (this.TransactionData.Patient != null)
                {
                    patientName = this.TransactionData.Patient.NameLast + "_" + this.TransactionData.Patient.NameFirst;
                }

                // The exported .cif holds the EDFBytes read beside FileName, byte for byte;
                // FileMode.Create overwrites a file of the same name.
                byte[] edfBytes = this.EDFBytes;
                FileStream fileStr = new FileStream(folderDlg.SelectedPath + "\\"
                                                           + patientName + "_"
                                                           + this.TransactionData.StartTime.ToString("yyyyMMddHHmmss") + ".cif",
                                                           FileMode.Create);
                fileStr.Write(edfBytes, 0, edfBytes.Length);
                fileStr.Close();
            }
        }

        /// <summary>
        /// Export Raw data to text files in user selected folder
        /// </summary>
        public void ExportAsText()
        {
            FolderBrowserDialog folderDlg = new System.Windows.Forms.FolderBrowserDialog();
            folderDlg.ShowNewFolderButton = true;
            folderDlg.Description = "Export data to .txt - Select a directory to export the session data as text";

            if (folderDlg.ShowDialog() == DialogResult.OK)
            {
                SolroTia.EDF.EDFFile _edf = new SolroTia.EDF.EDFFile();
                // The EDF is parsed from EDFBytes rather than from a path, so this first access
                // loads the bytes from disk if they are not yet cached.
                _edf.readStream(new StreamReader(new MemoryStream(this.EDFBytes)));
                #region Export all raw data
                foreach (SolroTia.EDF.EDFSignal signal in _edf.Header.Signals)
                {
                    List<float> values = _edf.retrieveSignalSampleValues(signal);
                    StringBuilder str = new StringBuilder();

                    str.Append(signal.Label + "\t");
                    // The second header field is the sampling rate: samples per data record
                    // divided by record duration, e.g. 256 samples in 1-second records gives 256.
                    str.Append(signal.NumberOfSamplesPerDataRecord / _edf.Header.DurationOfDataRecordInSeconds + "\n");
                    foreach (float d in values)
                    {
                        // Each value uses float's default string form under the current culture,
                        // so the decimal separator follows the system settings.
                        str.Append(d + "\n");
                    }

                    // Writes one file per signal, named by the EDF start time and the label with
                    // spaces turned into underscores. Two signals whose labels match after that
                    // change write to the same file, and the later one wins.
                    FileStream fileStr = new FileStream(folderDlg.SelectedPath + "\\"
                                                               + _edf.Header.StartDateTime.ToString("yyyyMMddHHmmss") + "_"
                                                               + signal.Label.Replace(' ', '_') + ".txt",
                                                               FileMode.Create);
                    // ASCII encoding turns any non-ASCII character in a label or value into '?'.
                    byte[] buf = Encoding.ASCII.GetBytes(str.ToString());
                    fileStr.Write(buf, 0, buf.Length);

                    fileStr.Close();
                }
                #endregion
            }
        }


        /**
         * Only allows downloads that are less than 24 hours (for month bar). Displays an error if blob data empty
         * or more than 24 hours.
         */
        public bool CheckDownloadRange(List<IOximeterRecording> downloadList)
        {
            // Sort reorders the caller's list in place by the recordings' own comparison. The
            // check then takes the first element's StartTime and the last element's EndTime.
            downloadList.Sort();

            if (downloadList.Count > 0)
            {
                // Example: a first recording starting at 22:00 and a last one ending at 23:30 the
                // next day give 25.5 hours, so the message reports 25.5 and false is returned.
                // Exactly 24 hours passes.
                TimeSpan ts = downloadList[downloadList.Count - 1].EndTime - downloadList[0].StartTime;
                if (ts.TotalHours > 24)
                {
                    MessageBox.Show("You can only download up to 24 hours of data at once\n" + 
                        "Your selected range, from " + downloadList[0].StartTime.ToString("yyyy/MM/dd hh:mm:ss tt") + " to " +
                        downloadList[downloadList.Count - 1].EndTime.ToString("yyyy/MM/dd hh:mm:ss tt") + ", comes to " +
                        Math.Round(ts.TotalHours, 1) + " hours.");
                    return false;
                }
                return true;
            }
            else
            {
                MessageBox.Show("This record does not contain anything that can be downloaded.");
                return false;
            }
        }

        public void DeleteSleepStudy()
        {
            // With a null Patient, ?. yields null and the name part of the question is simply
            // empty.
            string question = "Do you want to delete a patient sleep study of " +
                        this.TransactionData.Patient?.NameLast +
                        "'s \nwith the starting time of " + this.TransactionData.StartTime.ToString("yyyy/MM/dd hh:mm:ss tt");

            MsgBoxResult result = Microsoft.VisualBasic.Interaction.MsgBox(
                question,
                MsgBoxStyle.YesNo,
                "Confirm");

            // Only a Yes answer deletes anything. The PatientConnectionResources.EXTENSION_EDF file goes first, then
            // FileName itself, and a missing file is skipped.
            if (result == MsgBoxResult.Yes)
            {
                FileInfo file = new FileInfo(Path.ChangeExtension(this.FileName, PatientConnectionResources.EXTENSION_EDF));
                if (file.Exists)
                {
                    file.Delete();
                }
                FileInfo xmlFile = new FileInfo(this.FileName);
                if (xmlFile.Exists)
                {
                    xmlFile.Delete();
                }

                // Assumes this control sits exactly five Parent levels below a ucMain; any other
                // nesting makes a Parent lookup return null or the cast throw.
                var main = (ucMain)Parent.Parent.Parent.Parent.Parent;

                main.RefreshCaseList();
            }
        }

        /// <summary>
        /// Empty hook for subclasses to load a study; the base does nothing with tran or
        /// fileToOpen.
        /// </summary>
        public virtual void OpenSleepStudy(SleepTransactionData tran, string fileToOpen)
        {

        }

        public virtual void ImportSleepStudy(KeyValuePair<string, SleepTransactionData> imp)
        {
        }

        /// <summary>
        /// Empty here; subclasses override it to react to the download progress that
        /// InitializeControl wires up.
        /// </summary>
        public virtual void OnDownloadStatus(object   sender,
                              OximeterDownloadStatusEventArgs e)
        {
        }

        /// <summary>
        /// Hands the device's download progress to OnDownloadStatus.
        /// </summary>
        public void InitializeControl(IOximeter m)
        {
            // A null device is ignored. Each call adds another subscription, so calling it twice
            // for one device makes OnDownloadStatus run twice per update.
            if (m != null)
                m.IOximeterDownloadStatusChanged += OnDownloadStatus;
        }

        #region Event Raisers
        internal void RaiseImportUpload(bool upload)
        {
            // Nothing happens when no handler is subscribed; otherwise handlers get FileName and
            // the upload flag.
            if (this.OnImportUpload != null)
                this.OnImportUpload(new ucPatientSleepStudy.EditEventArgs(this.FileName, upload));
        }

        internal void RaiseEditPatient()
        {
            if (this.OnEditPatient != null)
                this.OnEditPatient(new ucPatientSleepStudy.EditPatientEventArgs(this.FileName));
        }
        #endregion // Event Raisers

        #region EventHandlerDelegates

        public delegate void ImportEventHandler(ImportEventArgs e);
        public delegate void EditEventHandler(EditEventArgs e);
        public delegate void EditPatientEventHandler(EditPatientEventArgs e);

        private delegate void StatusDelegate(string msg);

        public delegate void ImportCompleteAndSucceedDelegate(bool importCompleted, bool importSucceed);
        #endregion  // EventHandlerDelegates

        #region Event Class Defintions
        /// <summary>
        /// Carries the oximeter and path given at construction; both are read-only afterwards.
        /// </summary>
        public class ImportEventArgs : EventArgs
        {
            protected IOximeter _oMeter;
            protected string _filePath;

            public ImportEventArgs(IOximeter om, string fp)
            {
                this._oMeter = om;
                this._filePath = fp;
            }
            public IOximeter Oximeter
            {
                get { return this._oMeter; }
            }
            public string FilePath
            {
                get { return this._filePath; }
            }
        }

        public class EditPatientEventArgs : EventArgs
        {
            private string _filePath;

            public EditPatientEventArgs(string fp)
            {
                this._filePath = fp;
            }
            public string FilePath
            {
                get { return this._filePath; }
            }
        }

        /// <summary>
        /// Carries the case file path and the flag passed to RaiseImportUpload, both fixed at
        /// construction.
        /// </summary>
        public class EditEventArgs : EventArgs
        {    
            protected bool _upload;
            protected string _filePath;

            public EditEventArgs(string fp, bool upld)
            {     
                this._filePath = fp;
                _upload = upld;
            }
            public bool Upload
            {
                get { return this._upload; }
            }
            public string FilePath
            {
                get { return this._filePath; }
            }
        }
        #endregion
    }
}
