using System;

namespace DalroLor
{
    /// <summary>
    /// Class containing  neccessary materials to extend other classes to contain a download status event.  Common to both the recording and the device. 
    /// </summary>
    public class OximeterDownloadStatusEvent
    {

        /// <summary>
        /// Event for if a download sta tus changes
        /// </summary>
        public event EventHandler<OximeterDownloadStatusEventArgs> IOximeterDownloadStatusChanged;
        /// <summary>
        /// Fires the download status change event.
        /// </summary>
        /// <param name="e">The e.</param>
        protected virtual void OnDownloadStatusChanged(OximeterDownloadStatusEventArgs e)
        {
            // Copying the delegate before the null test keeps a handler removed on another thread
            // between the test and the call from causing a NullReferenceException.
            EventHandler<OximeterDownloadStatusEventArgs> handler = IOximeterDownloadStatusChanged;

            if (handler != null)
            {
                // Handlers run on the raising thread, with the device or recording as the sender.
                handler(this, e);
            }
        }
    }
}
