using System;

namespace SolroTia.EDF
{
    /// <summary>
    /// One signal of an EDF file: its label and the scaling between the 16-bit digital samples
    /// stored in the file and the physical values held in memory.
    /// </summary>
    public class EDFSignal
    {
        public string Label { get; set; }
        public string LabelType { get; set; }
        public float PhysicalMinimum { get; set; }
        public float PhysicalMaximum { get; set; }
        public float DigitalMinimum { get; set; }
        public float DigitalMaximum { get; set; }
        public int NumberOfSamplesPerDataRecord { get; set; }

        /// <summary>
        /// An in-memory identity for the caller; it is not stored in the file.
        /// </summary>
        public Guid Key { get; set; }

        /// <summary>
        /// The key of this signal's samples in every EDFDataRecord, "index:label" as the signal was
        /// read or added. It is given once and never recomputed, so a signal keeps its samples when
        /// its Label is renamed, and two signals with the same label keep distinct keys.
        /// </summary>
        public string IndexNumberWithLabel { get; internal set; }

        // Header text that no caller reads, kept so that a file read and written again keeps it.
        internal string TransducerType = "";
        internal string PhysicalDimension = "";
        internal string Prefiltering = "";
    }
}
