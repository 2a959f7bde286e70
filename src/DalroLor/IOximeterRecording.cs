using System;
using System.Collections.Generic;
using SolroTia.EDF;

namespace DalroLor
{
    /// <summary>
    /// Base obect to store and house all data downloaded from oximeter's or noninterpreted data from a file loaded off the hard drive
    /// </summary>
    public abstract class IOximeterRecording : OximeterDownloadStatusEvent, IComparable
    { 
        protected List<OximeterSignal> _signals = new List<OximeterSignal>();
        protected DateTime _start_time = DateTime.MinValue;
        protected DateTime _end_time = DateTime.MinValue;
        /// <summary>
        /// long.MinValue marks a length not yet set; Refresh puts it back to this value.
        /// </summary>
        protected long _data_length = long.MinValue;
        protected bool _successful_download = false;

        public abstract IOximeterRecording LoadFromFile(string file_path);

        /// <summary>
        /// Loads all the recordings.
        /// </summary>
        /// <returns>A list of oximeter recordings</returns>
        public abstract List<IOximeterRecording> LoadOximeterRecordings();

        /// <summary>
        /// Saves the recording as file.
        /// </summary>
        /// <param name="file_path">The file_path.</param>
        public abstract bool SaveRecordingAsFile(string file_path);

        /// <summary>
        /// Gets the signal by signal type.
        /// </summary>
        /// <param name="signalType">Type of the signal.</param>
        /// <returns></returns>
        public OximeterSignal GetSignalBySignalType(OximeterSignalType signalType)
        {
            foreach (OximeterSignal signal in this.Signals)
            {
                if (signal.SignalType == signalType)
                {
                    return signal;
                }
            }
            return null;
        }


        /// <summary>
        /// Interprets the oximeter recording raw data.
        /// </summary>
        /// <param name="sleep_data">The sleep_data.</param>
        /// <returns></returns>
        public abstract String InterpretOximeterRecordingRawData(PatientSafety.SleepData sleep_data);

        /// <summary>
        /// Gets the signals.
        /// </summary>
        /// <value>
        /// The signals.
        /// </value>
        public List<OximeterSignal> Signals
        {
            get { return _signals; }
        }

        /// <summary>
        /// Gets or sets the start time.
        /// </summary>
        /// <value>
        /// The start time.
        /// </value>
        public DateTime StartTime
        {
            get { return _start_time; }
            set { _start_time = value; }
        }

        /// <summary>
        /// Gets or sets the end time.
        /// </summary>
        /// <value>
        /// The end time.
        /// </value>
        public DateTime EndTime
        {
            get
            {
                return _end_time;
            }
            set
            {
                _end_time = value;
            }
        }

        /// <summary>
        /// Gets the end time calculated by length of signals, may differ from what the read end time is
        /// </summary>
        /// <value>
        /// The end time.
        /// </value>
        public DateTime EndTimeCalculated
        {

            get
            {
                if (this.Signals.Count > 0)
                {
                    OximeterSignal signal_to_use = this.Signals[0];
                    foreach (OximeterSignal signal in this.Signals)
                    {
                        // Picks the signal with the shortest duration in seconds (sample count
                        // over rate), so the computed end never passes the end of any signal. A
                        // SampleRate of 0 gives an infinite or NaN duration.
                        if (signal.Samples.Count / signal.SampleRate < signal_to_use.Samples.Count / signal_to_use.SampleRate)
                        {
                            signal_to_use = signal;
                        }
                    }
                    return EndOf(signal_to_use, _start_time);
                }
                else
                {
                    return this._start_time;
                }
            }
        }


        /// <summary>
        /// Gets or sets the byte legnth of the recording.
        /// </summary>
        /// <value>
        /// Data Lengh.
        /// </value>
        [System.Xml.Serialization.XmlIgnore]
        public virtual long DataLength
        {
            get { return _data_length; }
            set { _data_length = value; }
        }


        /// <summary>
        /// Gets or sets a value indicating whether [data successfully downloaded].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [data successfully downloaded]; otherwise, <c>false</c>.
        /// </value>
        public Boolean DataSuccessfullyDownloaded
        {
            get { return _successful_download; }
            set { _successful_download = value; }
        }

        /// <summary>
        /// Refreshes this instance.
        /// </summary>
        public void Refresh()
        {
            // Clears signals, length and download flag but leaves start and end times as they are.
            _signals = new List<OximeterSignal>();
            _data_length = long.MinValue;
            _successful_download = false;
        }

        /// <summary>
        /// Gets a value indicating whether this instance has potential data loss.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance has potential data loss; otherwise, <c>false</c>.
        /// </value>
        [System.Xml.Serialization.XmlIgnore]
        public bool HasPotentialDataLoss { get; protected set; }

        /// <summary>
        /// Given a list of Oximeter Recordings it combines and pads known valued that proceed on from one record to the next.  IE: when the recording starts a gap of 4 hours later a recording resumes.  This function can not be used when there are gaps in SleepStats.  Used for visual displays in principle.
        /// </summary>
        /// <param name="recs">List of recordings that make up an entire Sleep Stats </param>
        /// <returns>IOximeterRecording object that is an entire study including gaps</returns>
        public static IOximeterRecording CombineAndPadRecordings(List<IOximeterRecording> recs)
        {
            // Sorts the caller's list in place by StartTime through CompareTo, so the caller's
            // order changes. An empty list throws at recs[0].
            recs.Sort();
            IOximeterRecording combined = new TestOximeterRecording();
            Boolean do_not_init = false;
            combined.StartTime = recs[0].StartTime;
            //Iterate through each recording
            for (int i = 0; i < recs.Count; i++)
            {
                //Iterate through signals per recording
                foreach (OximeterSignal signal in recs[i].Signals)
                {
                    // Output signals are created from the first recording's signals, and from a
                    // signal type first seen in a later recording, which is then padded from the
                    // study's start.
                    if (!do_not_init || combined.GetSignalBySignalType(signal.SignalType) == null)
                    {
                        combined.Signals.Add(new OximeterSignal(signal.SignalType));
                        combined.GetSignalBySignalType(signal.SignalType).SampleRate = signal.SampleRate;
                    }

                    OximeterSignal combined_signal = combined.GetSignalBySignalType(signal.SignalType);

                    PadUntil(combined_signal, combined.StartTime, recs[i].StartTime);
                    combined_signal.Samples.AddRange(signal.Samples);
                }
                // Set after the first recording so later recordings reuse the signals made from
                // the first one.
                do_not_init = true;
                // A signal that this recording lacks is padded over the recording's length too,
                // so that every signal spans the whole study.
                foreach (OximeterSignal combined_signal in combined.Signals)
                {
                    if (recs[i].GetSignalBySignalType(combined_signal.SignalType) == null)
                    {
                        PadUntil(combined_signal, combined.StartTime, recs[i].EndTimeCalculated);
                    }
                }
            }
            combined.EndTime = combined.EndTimeCalculated;
            return combined;
        }

        /// <summary>
        /// Where a signal that begins at start ends, by its sample count and rate.
        /// </summary>
        private static DateTime EndOf(OximeterSignal signal, DateTime start)
        {
            // Example: 300 samples at 1 Hz add 300,000 ms to the start time. The int cast
            // caps the span near 24.8 days.
            return start.Add(new TimeSpan(0, 0, 0, 0, (int)Math.Round((signal.Samples.Count / signal.SampleRate) * 1000, 0)));
        }

        /// <summary>
        /// Pads a signal of a combined recording that begins at start from the signal's own end up
        /// to until, if until is later.
        /// </summary>
        private static void PadUntil(OximeterSignal signal, DateTime start, DateTime until)
        {
            DateTime end = EndOf(signal, start);
            if (until > end)
            {
                // Gap samples = gap ms / (1000 / rate); e.g. a 4 s gap at 1 Hz gives 4
                // samples, at 75 Hz gives 300.
                float[] pad = new float[Math.Abs((long)Math.Round((Math.Abs((long)Math.Round((until - end).TotalMilliseconds)) / (1000 / signal.SampleRate)), 0))];

                if (signal.SignalType == OximeterSignalType.OximetryArtifact)
                {
                    for (int m = 0; m < pad.Length; m++)
                    {
                        // Artifact padding is filled with 3 while every other signal type
                        // pads with 0.
                        pad[m] = 3;
                    }
                }

                signal.Samples.AddRange(pad);
            }
        }

        /// <summary>
        /// Compares to.
        /// </summary>
        /// <param name="obj">The object.</param>
        /// <returns></returns>
        public int CompareTo(object obj)
        {
            if (obj is IOximeterRecording)
            {
                return this.StartTime.CompareTo(((IOximeterRecording)obj).StartTime);
            }
            else
            {
                // A null argument throws NullReferenceException here from obj.GetType() instead of
                // the ArgumentException.
                throw new ArgumentException("Cannont compare " + obj.GetType().ToString() + " to a IOximeterRecording");
            }
        }
    }
}
