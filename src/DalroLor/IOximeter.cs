using System;
using System.Collections.Generic;

namespace DalroLor
{
    /// <summary>
    /// Base class for Intergrated Device Netowrking Oximeters that encapsulates all the meta data associated with them in addition to methods for downloading and displaying real-time oximetry feedback.
    /// </summary>
    public abstract class IOximeter : OximeterDownloadStatusEvent
    { 

        //Methods

        /// <summary>
        /// Loads all oximeters off hardware
        /// </summary>
        /// <returns>List of oximeters loaded off the hardware</returns>
        public abstract List<IOximeter> LoadOximeters();

        /// <summary>
        /// Gets or sets the current on-device clock.
        /// </summary>
        /// <value>
        /// On device clock
        /// </value>
        public abstract DateTime Clock { get; set; }
        /// <summary>
        /// Clears this instance of all recordings
        /// </summary>
        /// <returns>True if successful and otherwise false</returns>
        public abstract Boolean Clear();

        /// <summary>
        /// Closes the USB connection to the device
        /// </summary>
        /// <returns>True if succesful and otherwise false</returns>
        public abstract Boolean CloseDevice();

        //Properties

        /// <summary>
        /// Gets a value indicating whether the device is connected.
        /// </summary>
        /// <value>
        ///   <c>true</c> if the device is connected otherwise, <c>false</c>.
        /// </value>
        public abstract bool IsConnected { get; }

        /// <summary>
        /// Gets the description.
        /// </summary>
        /// <value>
        /// The description.
        /// </value>
        public abstract String Description { get ; }
        /// <summary>
        /// Gets the serial_number.
        /// </summary>
        /// <value>
        /// The serial number.
        /// </value>
        public abstract String SerialNumber { get; }

        /// <summary>
        /// Gets or sets the body value
        /// </summary>
        /// <value>
        /// Body value.
        /// </value>
        public abstract ushort Body { get; set; }

        /// <summary>
        /// Refreshes all variables that are stored locally rather than on device
        /// </summary>
        public abstract void Refresh();

        /// <summary>
        /// Gets the  noninterpreted recordings from the device.
        /// </summary>
        /// <returns>List of the noninterpreted recordings</returns>
        public abstract List<IOximeterRecording> GetRecordings();

        /// <summary>
        /// Gets the recording at a given time
        /// </summary>
        /// <param name="start_time"> Start time of the recording to get</param>
        /// <returns>IOximeterRecording object or null</returns>
        public abstract IOximeterRecording GetRecordingByStartTime(DateTime start_time);

        /// <summary>
        /// Gets the and interprets file recordings.
        /// </summary>
        /// <param name="study">The sleep study.</param>
        /// <returns></returns>
        public abstract List<IOximeterRecording> GetAndInterpretRecordings(SleepStudy study);
    }
}
