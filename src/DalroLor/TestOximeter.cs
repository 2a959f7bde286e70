using System;
using System.Collections.Generic;

namespace DalroLor
{
    /// <summary>
    /// Dummy Test Oximeter Device
    /// </summary>
    public class TestOximeter : IOximeter
    {
        /// <summary>
        /// Loads all oximeters off hardware
        /// </summary>
        /// <returns>List of oximeters loaded off the hardware</returns>
        public override List<IOximeter> LoadOximeters()
        {
            // Only GetRecordings and GetRecordingByStartTime and IsConnected work on this test
            // device; other members throw NotImplementedException.
            throw new NotImplementedException();
        }

        /// <summary>
        /// Gets a value indicating whether the device is connected.
        /// </summary>
        /// <value>
        ///   <c>true</c> if the device is connected otherwise, <c>false</c>.
        /// </value>
        public override bool IsConnected
        {
            // Always reports connected so callers can proceed without hardware.
            get { return true; }
        }

        /// <summary>
        /// Gets or sets the current on-device clock.
        /// </summary>
        /// <value>
        /// On device clock
        /// </value>
        public override System.DateTime Clock
        {
            get
            {
                throw new NotImplementedException();
            }
            set
            {
                throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Clears this instance of all recordings
        /// </summary>
        /// <returns>
        /// True if successful and otherwise false
        /// </returns>
        public override bool Clear()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Closes the USB connection to the device
        /// </summary>
        /// <returns>
        /// True if succesful and otherwise false
        /// </returns>
        public override bool CloseDevice()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Gets the description.
        /// </summary>
        /// <value>
        /// The description.
        /// </value>
        public override string Description
        {
            get { throw new NotImplementedException(); }
        }

        /// <summary>
        /// Gets the serial_number.
        /// </summary>
        /// <value>
        /// The serial number.
        /// </value>
        public override string SerialNumber
        {
            get { throw new NotImplementedException(); }
        }

        /// <summary>
        /// Gets or sets the body value
        /// </summary>
        /// <value>
        /// Body value.
        /// </value>
        public override ushort Body
        {
            get
            {
                throw new NotImplementedException();
            }
            set
            {
                throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Refreshes all variables that are stored locally rather than on device
        /// </summary>
        public override void Refresh()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Gets the noninterpreted recordings from the device.
        /// </summary>
        /// <returns>
        /// List of the noninterpreted recordings
        /// </returns>
        public override List<IOximeterRecording> GetRecordings()
        {
            // Each call builds a new TestOximeterRecording, so the cached list inside it is
            // rebuilt and start times shift with the current clock on every call.
            return new TestOximeterRecording().LoadOximeterRecordings();
        }

        /// <summary>
        /// Gets the interpreted recordings from the device.
        /// </summary>
        /// <returns>
        /// List of the interpreted recordings
        /// </returns>
        public override List<IOximeterRecording> GetAndInterpretRecordings(SleepStudy study)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Gets the recording by start time.
        /// </summary>
        /// <param name="start_time">The start_time.</param>
        /// <returns></returns>
        public override IOximeterRecording GetRecordingByStartTime(DateTime start_time)
        {
            // Because GetRecordings rebuilds the list from DateTime.Now, a start time read from an
            // earlier call only matches while the whole-second values still agree.
            foreach (IOximeterRecording recording in this.GetRecordings())
            {
                DateTime round_start = recording.StartTime;
                // Strips milliseconds so the match is to the whole second; fields are compared one
                // by one, ignoring Kind and anything finer than a second.
                round_start = round_start.AddMilliseconds(-round_start.Millisecond);
                if (round_start.Year == start_time.Year && round_start.Month == start_time.Month &&
                    round_start.Day == start_time.Day && round_start.Hour == start_time.Hour &&
                    round_start.Minute == start_time.Minute && round_start.Second == start_time.Second)
                {
                    return recording;
                }
            }
            return null;
        }
    }
}
