/*
 * Carries the result of reading the device's configuration, either as an exception handed to the
 * base class or as six values set together by the second constructor. Each value has a public
 * getter and a private setter, so nothing outside can change it after construction.
 */
using System;

namespace App.Sync 
{
    /// <summary>Event raised when the device's configuration is read; if an error occurs, it carries an exception</summary>
    public class ReadingEventArgs : FaultEventArgs 
    {
        #region Properties
        private string unit;
        public string Unit() { return unit; }
        private void Unit(string value) { unit = value; }
        #endregion
        #region Properties
        private string mode;
        public string Mode() { return mode; }
        private void Mode(string value) { mode = value; }
        #endregion
        #region Properties
        private int baudRate;
        public int BaudRate() { return baudRate; }
        private void BaudRate(int value) { baudRate = value; }
        #endregion
        #region Properties
        private string parity;
        public string Parity() { return parity; }
        private void Parity(string value) { parity = value; }
        #endregion
        #region Properties
        private string version;
        public string Version() { return version; }
        private void Version(string value) { version = value; }
        #endregion
        #region Properties
        private string portName;
        public string PortName() { return portName; }
        private void PortName(string value) { portName = value; }
        #endregion

        #region Constructors
        /// <summary>
        /// Error form: every value keeps its default, so the strings read as null and BaudRate as
        /// 0; callers must check Error() before using them, as the handlers in WeighingScale do.
        /// </summary>
        public ReadingEventArgs(Exception exception) : base(exception) { }
        /// <summary>
        /// Success form. The base exception stays null.
        /// </summary>
        public ReadingEventArgs(string unitText, string modeText, int baudRateValue, string parityText, string versionText, string portNameText)
        {
            Unit(unitText);
            Mode(modeText);
            BaudRate(baudRateValue);
            Parity(parityText);
            Version(versionText);
            PortName(portNameText);
        }
        #endregion
    }
}
