/*
 * Adapts a serial-port oximeter driver to the IOximeter and IOximeterRecording contracts.
 * OximeterDevice subscribes to three driver events in its driver constructor and re-raises them.
 * Update events rebuild the cached recording list from the driver's last batch before
 * RecordingsUpdated fires, read events become DataAvailable, and completed commands become
 * StatusChanged. Lookups by start time and GetRecordings read that cache, so they depend on an
 * update arriving after StartDevice asks the driver to download. Each OximeterRecording turns its
 * raw readings into SpO2, pulse and artifact signals when it is built.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using DalroLor;
using Resources;
using RecordingData = App.Sync.RecordSeries;
using SignalSample = App.Sync.Reading;

namespace Oximetry
{
    public class OximeterDevice: IOximeter
    {
        /// <summary>
        /// The parameterless constructor leaves this null and subscribes to nothing, so members
        /// that use it only work on instances built with a driver.
        /// </summary>
        public OximeterDriver Device;
        /// <summary>
        /// Filled only by MakeInternalRecordings, so it stays null until the first error-free
        /// update event.
        /// </summary>
        private List<IOximeterRecording> _recordings;
        
        #region Constructors

        public OximeterDevice()
        {
        }

        public OximeterDevice(OximeterDriver driver)
        {
            Device = driver;
            Device.OnUpdate += new EventHandler<OximeterEventArgs>(OxiDevice_OnUpdate);
            Device.OnRecordingRead += new EventHandler<OximeterEventArgs>(OxiDevice_OnRecordingRead);
            Device.OnCommandCompleted += new EventHandler<OximeterEventArgs>(OxiDevice_OnCommandCompleted);
        }
        #endregion

        void OxiDevice_OnCommandCompleted(object sender, OximeterEventArgs e)
        {
            if (StatusChanged != null)
                StatusChanged(this, e);
        }

        void OxiDevice_OnRecordingRead(object sender, OximeterEventArgs e)
        {
            if (DataAvailable != null)
                DataAvailable(this, e);
        }

        /// <summary>
        /// The getter returns DateTime.MinValue without asking the device; only the setter reaches
        /// the driver.
        /// </summary>
        public override System.DateTime Clock
        {
            get
            {
                return DateTime.MinValue;
            }

            set
            {
                Device.SetDateTimeClock(value);
            }
        }

        public override string Description
        {
            get
            {
                return DeviceStrings.GetDescription();
            }
        }

        /// <summary>
        /// Reading this property calls Connect on the driver each time and reports that call's
        /// result.
        /// </summary>
        public override bool IsConnected
        {
            get
            {
                return Device.Connect();
            }
        }

        public override string SerialNumber
        {
            get
            {
                return DeviceStrings.GetSerialNumber();
            }
        }

        public override bool Clear()
        {
            Device.RemoveRecordings();
            return false;
        }
        
        public override bool CloseDevice()
        {
            /* N/A */
            return true;
        }

        public override ushort Body
        {
            get
            {
                /* N/A */
                return 0;
            }

            set
            {
                /* N/A */
            }
        }

        public override void Refresh()
        {
            /* N/A */
        }

        /// <summary>Obtains recordings for the selected sleepstudy, maps them to the IOximeterRecordings. </summary>
        /// <returns>List of IOximeterRecordings.</returns>
        public override List<IOximeterRecording> GetAndInterpretRecordings(SleepStudy study)
        {
            // One entry per study recording, in the study's order, taken from this device's cache
            // rather than from the study's own objects.
            List<IOximeterRecording> RecordingsToReturn = new List<IOximeterRecording>();

            foreach (IOximeterRecording recording in study.Recordings)
                RecordingsToReturn.Add(GetRecordingByStartTime(recording.StartTime));

            return RecordingsToReturn;
        }

        public override IOximeterRecording GetRecordingByStartTime(DateTime recordingStart)
        {
            // First throws InvalidOperationException when no cached recording has exactly this
            // start time, so a study recording absent from the last batch makes
            // GetAndInterpretRecordings throw too.
            return _recordings.First(r => r.StartTime == recordingStart);
        }

        public override List<IOximeterRecording> GetRecordings()
        {
            // Returns the cached list itself; a later update assigns a new list instead of
            // changing one a caller already holds.
            return _recordings;
        }

        public override List<IOximeter> LoadOximeters()
        {
            List<IOximeter> Devices = new List<IOximeter>();
            // Each port name the scanner reports gets a new device object with its own driver.
            List<string> connected = new DeviceScanner().GetConnectedComPorts();
            for (int i = 0; i < connected.Count; i++ )
            {
                Devices.Add(new OximeterDevice(new OximeterDriver(connected[i])));
            }
            return Devices;
        }

        public event EventHandler<OximeterEventArgs> RecordingsUpdated;
        public bool IsMonitoring()
        {
            return Device.IsReady();
        }

        public void ResetDevice()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The downloaded data comes back later through the driver's update event, which refills
        /// the cache.
        /// </summary>
        public void StartDevice()
        {
            Device.DownloadRecordings();
        }

        public event EventHandler<OximeterEventArgs> DataAvailable;

        public event EventHandler<OximeterEventArgs> StatusChanged;

        private void OxiDevice_OnUpdate(object sender, OximeterEventArgs e)
        {
            // The list is rebuilt only when the event carries no error. The rebuild runs
            // before subscribers are notified so they can read the fresh list.
            if (e.Error() == null)
            {
                MakeInternalRecordings();
            }

            if (RecordingsUpdated != null)
            {
                RecordingsUpdated(this, e);
            }
        }

        private void MakeInternalRecordings()
        {
            // A fresh list is assigned rather than the old one cleared, so lists handed out
            // earlier keep the previous batch.
            _recordings = new List<IOximeterRecording>();
            foreach (RecordingData newRecording in Device.LastBatch().GetRecordings())
            {
                _recordings.Add(new OximeterRecording(newRecording));
            }
        }
    }

    public class OximeterRecording: IOximeterRecording
    {
        RecordingData _recording;

        public OximeterRecording(RecordingData recording)
        {
            _recording = recording;
            this.StartTime = recording.getStartTime();
            this.EndTime = recording.getEndTime();
            // Flags potential loss when the series reports lost data or reports itself empty.
            this.HasPotentialDataLoss = recording.isLostDataOrNot() || recording.isEmptyOrNot();
            MakeSignals();
        }

        private void MakeSignals()
        {
            // Every reading adds exactly one sample to each of the three signals, so their counts
            // match and index i in each refers to the same reading.
            _signals = new List<OximeterSignal>();
            OximeterSignal SpO2Signal = new OximeterSignal(OximeterSignalType.SPO2);
            OximeterSignal PulseSignal = new OximeterSignal(OximeterSignalType.Pulse);
            OximeterSignal QualitySignal = new OximeterSignal(OximeterSignalType.OximetryArtifact);

            SpO2Signal.SampleRate = 1;
            PulseSignal.SampleRate = 1;
            QualitySignal.SampleRate = 1;

            _signals.Add(SpO2Signal);
            _signals.Add(PulseSignal);
            _signals.Add(QualitySignal);

            foreach (SignalSample RecordEntry in _recording.getDatas())
            {
                float spo2Entry;
                int PREntry;
                // Empty or lost readings are stored as zero SpO2 and pulse, keeping their position
                // in time instead of being skipped.
                if (RecordEntry.isEmptyOrNot() || RecordEntry.isLostDataOrNot())
                {
                    spo2Entry = 0;
                    PREntry = 0;
                }
                else
                {
                    // The SpO2 value is joined from the integer part, a resource string and the
                    // decimal part, then parsed with float.Parse under the current culture; text
                    // that does not parse throws FormatException and stops the recording from
                    // being built.
                    spo2Entry = float.Parse(RecordEntry.getSpO2Value() + DeviceStrings.GetModelName() + RecordEntry.getDecimalValue());
                    PREntry = RecordEntry.getPR();
                }
                SpO2Signal.Samples.Add(spo2Entry);
                PulseSignal.Samples.Add(PREntry);

                // The artifact signal holds 3 when either value is zero and 0 otherwise; a reading
                // with SpO2 97 and pulse 0 still gets 3, as does every empty or lost reading.
                if (spo2Entry == 0 || PREntry == 0)
                {
                    QualitySignal.Samples.Add(3);
                }
                else
                {
                    QualitySignal.Samples.Add(0);
                }
            }
        }

        public override IOximeterRecording LoadFromFile(string file_path)
        {
            throw new NotSupportedException();
        }

        public override List<IOximeterRecording> LoadOximeterRecordings()
        {
            throw new NotSupportedException();
        }

        public override bool SaveRecordingAsFile(string file_path)
        {
            throw new NotSupportedException();
        }

        /// <summary>The signals are made from the device's readings when the recording is built.</summary>
        public override string InterpretOximeterRecordingRawData(PatientSafety.SleepData sleep_data)
        {
            /* N/A */
            return string.Empty;
        }
    }
}
