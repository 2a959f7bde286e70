using System;
using System.Collections.Generic;

namespace SolroTia.EDF
{
    /// <summary>
    /// The header of an EDF file: when the recording starts, how long each data record lasts, and
    /// its signals in file order.
    /// </summary>
    public class EDFHeader
    {
        public List<EDFSignal> Signals { get; } = new List<EDFSignal>();
        public DateTime StartDateTime { get; set; }

        /// <summary>
        /// Whole seconds; a new file has one-second records, the rate that
        /// OximeterSignal.GetEDFSignal gives its samples per record in.
        /// </summary>
        public int DurationOfDataRecordInSeconds { get; set; } = 1;

        internal string PatientIdentification = "";
        internal string RecordingIdentification = "";
    }
}
