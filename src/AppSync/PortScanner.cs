using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Management;

namespace App.Sync
{
    public class PortScanner
    {
        #region Properties
        private string deviceName = Strings.StringTable.StringAt20();
        #endregion

        #region Constructors
        public PortScanner() { }
        #endregion

        #region Public Methods
        /// <summary>
        /// Every exception is swallowed, so a failed WMI query yields an empty or partial list.
        /// </summary>
        public List<string> FindPorts()
        {
            List<string> ports = new List<string>();

            try
            {
                // Get list of devices using WMI.
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(Strings.StringTable.StringAt16());
                foreach (ManagementObject device in searcher.Get())
                {
                    // Retrieve name from PnP property.
                    string name = device[Strings.StringTable.StringAt17()] == null ? Strings.StringTable.StringAt18() : device[Strings.StringTable.StringAt17()].ToString();

                    // Check if it's a target device.
                    if (name.ToLower().Contains(deviceName))
                    {
                        // Remove COM prefix from name.
                        int start = name.IndexOf(Strings.StringTable.StringAt19()) + 1;
                        // Drops everything up to the marker and the last character, and the text
                        // between becomes the port name. If the marker is absent, start is 0 and
                        // only the last character is dropped.
                        int length = name.Length - start - 1;
                        string portName = name.Substring(start, length);

                        // Add string entry to the list.
                        ports.Add(portName);
                    }
                }
            }
            catch (Exception) { } //Search error, for example a port that lost access, a faulty PCI COM card, etc.

            return ports;
        }
        #endregion
    }
}
