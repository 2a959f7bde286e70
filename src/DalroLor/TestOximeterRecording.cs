using System;
using System.Collections.Generic;
using System.IO;
using PatientSafety;

namespace DalroLor
{
    /// <summary>
    /// Dummy Test Oximeter Recording
    /// </summary>
    class TestOximeterRecording : IOximeterRecording
    {
        /// <summary>
        /// Holds IOximeterRecording objects that are Loaded from test data
        /// </summary>
        private List<IOximeterRecording> recordings;

        /// <summary>
        /// Loads from file.
        /// </summary>
        /// <param name="file_path">The file_path.</param>
        /// <returns></returns>
        public override IOximeterRecording LoadFromFile(String file_path)
        {

            throw new NotImplementedException();
        }

        /// <summary>
        /// Raises the download status event to fake download of recording.
        /// </summary>
        internal void RaiseRecordingDownloadStatusChanged()
        {
            for (int i = 0; i <= 100; i++)
            {
                // Raises 101 events with position 0 to 100 and fixed bytes read 12 of total 24, so
                // listeners should not expect position to stay within the total.
                this.OnDownloadStatusChanged(new OximeterDownloadStatusEventArgs(0, 12, i, 24));
            }
        }

        /// <summary>
        /// Loads the test recordings.
        /// </summary>
        /// <returns>
        /// A list of oximeter recordings
        /// </returns>
        public override List<IOximeterRecording> LoadOximeterRecordings()
        {
            // The list is built once per instance and then the same list is returned on later
            // calls.
            if (recordings == null)
            {
                recordings = new List<IOximeterRecording>();

                for (int i = 0; i < 30; i++)
                {
                    IOximeterRecording recording = new TestOximeterRecording();
                    recording.DataLength = 20000000;
                    // Start times step back one minute each from four hours before now, so index 0
                    // is the latest and index 29 is 4 h 29 min ago. No signals are added, so
                    // EndTimeCalculated equals StartTime for these recordings.
                    recording.StartTime = DateTime.Now.Subtract(new TimeSpan(4, i, 0));
                    recording.DataSuccessfullyDownloaded = true;
                    recordings.Add(recording);
                }
            }
            return recordings;
        }

        /// <summary>
        /// Saves the recording as file.
        /// </summary>
        /// <param name="file_path">The file_path.</param>
        public override bool SaveRecordingAsFile(string file_path)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Interprets the oximeter recording raw data.
        /// </summary>
        /// <param name="sleep_data">The sleep_data.</param>
        /// <returns></returns>
        public override string InterpretOximeterRecordingRawData(SleepData sleep_data)
        {
            // Reads a CSV beside the application base directory; a missing file throws before any
            // progress event is raised, and the sleep_data argument is not used.
            String csv = File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + "SolroTia_CSV_Sample.csv");
            RaiseRecordingDownloadStatusChanged();
            return csv;
        }

    }
}
