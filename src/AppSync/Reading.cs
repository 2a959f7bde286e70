using System;

namespace App.Sync
{
    /// <summary>
    /// One sample a second: SpO2 as whole percent (Saturation) and tenths digit (Tenths), pulse
    /// rate in bpm (Pulse), whether the device had no measurement (IsError), and whether
    /// RecordSeries found it in an over-long run of equal readings (IsRepeated).
    /// </summary>
    public class Reading
    {
        private DateTime timestamp;
        public DateTime Timestamp() { return timestamp; }

        private int saturation;
        public int Saturation() { return saturation; }

        private int tenths;
        public int Tenths() { return tenths; }

        private int pulse;
        public int Pulse() { return pulse; }

        private bool isError;
        public bool IsError() { return isError; }

        private bool isRepeated;
        public bool IsRepeated() { return isRepeated; }
        internal void IsRepeated(bool value) { isRepeated = value; }

        public Reading(DateTime time, int saturation, int tenths, int pulse, bool error)
        {
            timestamp = time;
            this.saturation = saturation;
            this.tenths = tenths;
            this.pulse = pulse;
            isError = error;
        }
    }
}
