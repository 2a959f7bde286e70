/*
 * Holds a small byte table that the static constructor transforms in place, XORing each byte with
 * its index and a fixed value, and serves three strings cut from it by offset and length, caching
 * each on first request.
 */
using System.Text;
using System.Runtime.InteropServices;
using PatientSafety;

namespace Resources
{
    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    internal class DeviceStrings
    {
        internal static byte[] stringBytes;
        internal static string[] stringCache;

        static DeviceStrings()
        {
            stringCache = new string[3];
            stringBytes = new byte[] { 249, 199, 205, 204, 222, 252, 205, 217, 140 };
            for (int i = 0; i < stringBytes.Length; i++)
            {
                stringBytes[i] = (byte)(stringBytes[i] ^ i ^ 170);
            }
        }

        /// <summary>
        /// Stores the slice in cache slot i, so later calls to that getter skip decoding.
        /// </summary>
        private static string f(int i, int offset, int length)
        {
            string s = Encoding.UTF8.GetString(stringBytes, offset, length);
            stringCache[i] = s;
            return s;
        }

        public static string GetDescription()
        {
            return stringCache[0] ?? f(0, 0, 8);
        }

        public static string GetSerialNumber()
        {
            return stringCache[1] ?? f(1, 8, 0);
        }

        public static string GetModelName()
        {
            return stringCache[2] ?? f(2, 8, 1);
        }
    }
}
