using System;
using System.Collections.Generic;
using App.Sync;

namespace Oximetry
{
    /// <summary>
    /// The oximeter's serial driver: App.Sync's WeighingScale under the names OximeterDevice uses.
    /// </summary>
    public class OximeterDriver : WeighingScale
    {
        /// <summary>The outcome of a download (StartDevice): a null Error() is success.</summary>
        public event EventHandler<OximeterEventArgs> OnUpdate;

        /// <summary>The driver reports no single recording, so this is never raised.</summary>
        public event EventHandler<OximeterEventArgs> OnRecordingRead;

        /// <summary>The outcome of setting the clock, erasing or setting the counter.</summary>
        public event EventHandler<OximeterEventArgs> OnCommandCompleted;

        public OximeterDriver(string portName) : base(portName)
        {
            AddDateRead(Completed);
            AddTimeRead(Completed);
            AddCounterRead(Completed);
        }

        public void SetDateTimeClock(DateTime value) { SetDate(value); }

        public void RemoveRecordings() { ReadStatus(); }

        /// <summary>
        /// Downloads the recordings. The handler is attached again each time, because a port error
        /// drops every handler of the download's outcome.
        /// </summary>
        public void DownloadRecordings()
        {
            RemoveFaulted(Updated);
            AddFaulted(Updated);
            ReadConfiguration();
        }

        private void Updated(object sender, FaultEventArgs e) { if (OnUpdate != null) OnUpdate(this, new OximeterEventArgs(e.Error())); }

        private void Completed(object sender, FaultEventArgs e) { if (OnCommandCompleted != null) OnCommandCompleted(this, new OximeterEventArgs(e.Error())); }
    }

    /// <summary>The outcome of a driver command: Error() is its error, null on success.</summary>
    public class OximeterEventArgs : FaultEventArgs
    {
        public OximeterEventArgs(Exception error) : base(error) { }
    }

    public class DeviceScanner : PortScanner
    {
        /// <summary>The ports of the connected oximeters; WMI finds them, on Windows only.</summary>
        public List<string> GetConnectedComPorts() { return FindPorts(); }
    }

    /// <summary>App.Sync's recordings and readings under the names OximeterRecording uses.</summary>
    public static class RecordingNames
    {
        public static DateTime getStartTime(this RecordSeries series) { return series.FirstTime(); }
        public static DateTime getEndTime(this RecordSeries series) { return series.LastTime(); }
        public static List<Reading> getDatas(this RecordSeries series) { return series.Records(); }
        public static bool isLostDataOrNot(this RecordSeries series) { return series.Flagged(); }
        public static bool isEmptyOrNot(this RecordSeries series) { return series.IsStable(); }
        public static bool isEmptyOrNot(this Reading reading) { return reading.IsError(); }
        public static bool isLostDataOrNot(this Reading reading) { return reading.IsRepeated(); }
        public static int getSpO2Value(this Reading reading) { return reading.Saturation(); }
        public static int getDecimalValue(this Reading reading) { return reading.Tenths(); }
        public static int getPR(this Reading reading) { return reading.Pulse(); }
    }
}
