using System;
using System.Collections.Generic;

namespace DalroLor
{
    /// <summary>
    /// Encapsulates a Sleep Study.  Wrapper for multiple recordings.  Starts and stops.  Gaps are not padded.  This is to be used as direct access to recordings and downloading from device to keep user from interacting with device.  
    /// </summary>
    public class SleepStudy
    {
        private List<IOximeterRecording> recordings = new List<IOximeterRecording>();

        /// <summary>
        /// Gets the count of recordings in this study.
        /// </summary>
        /// <value>
        /// The recording count.
        /// </value>
        public int Count
        {
            get
            {
                return recordings.Count;
            }
        }

        /// <summary>
        /// Gets the start of this study.
        /// </summary>
        /// <value>
        /// The start of this study.
        /// </value>
        public DateTime Start
        {
            get 
            {
                // Reads index 0 with no sort, so Start is the first added recording, not always
                // the earliest, and throws when the study is empty.
                return this.recordings[0].StartTime;
            }
        }


        /// <summary>
        /// Gets the end of this study.
        /// </summary>
        /// <value>
        /// The end of this study.
        /// </value>
        public DateTime End
        {
            get 
            {
                // End is the EndTime of the last added recording; an empty study throws
                // ArgumentOutOfRangeException.
                return this.recordings[recordings.Count - 1].EndTime;
            }
        }

        /// <summary>
        /// Gets the duration of this study, effectively excludes all gaps.
        /// </summary>
        /// <value>
        /// The duration of this study.
        /// </value>
        public TimeSpan Duration 
        {
            get 
            {
                TimeSpan total = new TimeSpan();
                foreach(IOximeterRecording recording in recordings)
                {
                    // Adds only each recording's own span, so the time between recordings is left
                    // out; overlapping recordings are counted twice.
                    total = total + (recording.EndTime - recording.StartTime);
                }
                return total;
            }
        }

        /// <summary>
        /// Gets the recordings for this sleep study.
        /// </summary>
        /// <value>
        /// The recordings.
        /// </value>
        public List<IOximeterRecording> Recordings
        {
            get { return this.recordings; }
        }

        /// <summary>
        /// Gets the duration of a spefic recording
        /// </summary>
        /// <param name="index">The index.</param>
        /// <returns></returns>
        public TimeSpan GetDurationOfRecording(int index)
        {
            // A bad index is caught and returns TimeSpan.Zero, so a zero duration here may mean
            // either an empty recording or an invalid index.
            try
            {
                return recordings[index].EndTime - recordings[index].StartTime;
            }
            catch (Exception exception)
            {
                Console.WriteLine(exception.Message);
                return new TimeSpan();
            }
        }

        /// <summary>
        /// Adds a recording to this Sleep Study.
        /// </summary>
        /// <param name="rec">The rec.</param>
        public void Add(IOximeterRecording rec)
        {
            recordings.Add(rec);
        }

        /// <summary>
        /// Removes a specified recording from this sleep study
        /// </summary>
        /// <param name="rec">The rec.</param>
        public void Remove(IOximeterRecording rec)
        {
            recordings.Remove(rec);
        }
    }
}
