using System;

namespace DalroLor
{
    /// <summary>
    /// Class containing event arguments for Event OximeterDownloadChangedEvent
    /// </summary>
    public class OximeterDownloadStatusEventArgs : EventArgs
    {
        /// <summary>
        /// Holds the file index if this was a recording.  This will be 0 in the case of an Oximeter.
        /// </summary>
        protected long _file_index;
        /// <summary>
        /// Bytes read for a recording.
        /// </summary>
        protected long _bytes_read;
        /// <summary>
        /// Byte position for a recording.
        /// </summary>
        protected long _position;
        /// <summary>
        /// Byte length for a recording.
        /// </summary>
        protected long _bytes_total;

        /// <summary>
        /// Initializes a new instance of the <see cref="OximeterDownloadStatusEventArgs"/> class.
        /// </summary>
        /// <param name="file_index">File index.</param>
        /// <param name="bytes_read">Bytes read.</param>
        /// <param name="position">Position.</param>
        /// <param name="bytes_total">byte length.</param>
        public OximeterDownloadStatusEventArgs(long file_index, long bytes_read, long position, long bytes_total)
        {
            // Values are stored as given with no range check, so position may exceed bytes_total;
            // the test recording raises positions 0 to 100 against a total of 24.
            _file_index = file_index;
            _bytes_read = bytes_read;
            _position = position;
            _bytes_total = bytes_total;
        }

        /// <summary>
        /// Gets the file index.
        /// </summary>
        /// <value>
        /// The file index.
        /// </value>
        public long FileIndex
        {
            get { return _file_index; }
        }

        /// <summary>
        /// Gets the bytes read.
        /// </summary>
        /// <value>
        /// The bytes read.
        /// </value>
        public long BytesRead
        {
            get { return _bytes_read; }
        }

        /// <summary>
        /// Gets the position.
        /// </summary>
        /// <value>
        /// The position.
        /// </value>
        public long Position
        {
            get { return _position; }
        }

        /// <summary>
        /// Gets the bytes total.
        /// </summary>
        /// <value>
        /// The bytes total.
        /// </value>
        public long BytesTotal
        {
            get { return _bytes_total; }
        }
    }
}
