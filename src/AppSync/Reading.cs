using System;

namespace App.Sync
{
    /// <summary>
    /// One sample a second: SpO2 as whole percent (Extra) and tenths digit (Length), pulse rate in
    /// bpm (Status), whether the device had no measurement (IsError), and whether RecordSeries
    /// found it in an over-long run of equal readings (IsRetry).
    /// </summary>
    public class Reading
    {
        private DateTime timestamp;
        public DateTime Timestamp() { return timestamp; }

        private int extra;
        public int Extra() { return extra; }

        private int length;
        public int Length() { return length; }

        private int status;
        public int Status() { return status; }

        private bool isError;
        public bool IsError() { return isError; }

        private bool isRetry;
        public bool IsRetry() { return isRetry; }
        internal void IsRetry(bool value) { isRetry = value; }

        public Reading(DateTime time, int saturation, int tenths, int pulse, bool error)
        {
            timestamp = time;
            extra = saturation;
            length = tenths;
            status = pulse;
            isError = error;
        }
    }
}
