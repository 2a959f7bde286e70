using System;

namespace App.Sync 
{
    /// <summary>Event that carries an exception or the result of reading the frames</summary>
    public class ResultEventArgs : FaultEventArgs 
    {
        #region Properties
        private SegmentBuilder result;
        /// <summary>
        /// Returns the downloaded batch; Error gives the exception.
        /// </summary>
        public SegmentBuilder Result() { return result; }
        private void Result(SegmentBuilder value) { result = value; }
        #endregion

        #region Constructors
        public ResultEventArgs(Exception exception) : base(exception) { }
        public ResultEventArgs(SegmentBuilder value) 
        {
            Result(value);
        }
        #endregion
    }
}
