using System.Runtime.InteropServices;
using System.Text;

namespace App.Sync.Strings
{
    /// <summary>
    /// Holds the resource strings as one byte array, transformed once at type initialisation. Each
    /// string is cut out and cached on first request.
    /// </summary>
    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    internal class StringTable
    {
        internal static byte[] encodedData;

        /// <summary>
        /// One slot per index, where a null slot means not yet decoded; indices without a
        /// StringAt method are not in the table.
        /// </summary>
        internal static string[] cachedStrings;

        private static string Decode(int index, int offset, int length)
        {
            string value = Encoding.UTF8.GetString(encodedData, offset, length);
            cachedStrings[index] = value;
            return value;
        }

        public static string StringAt15() { return cachedStrings[15] ?? Decode(15, 0, 19); }
        public static string StringAt16() { return cachedStrings[16] ?? Decode(16, 19, 54); }
        public static string StringAt17() { return cachedStrings[17] ?? Decode(17, 73, 4); }
        public static string StringAt18() { return cachedStrings[18] ?? Decode(18, 77, 0); }
        public static string StringAt19() { return cachedStrings[19] ?? Decode(19, 77, 1); }
        public static string StringAt20() { return cachedStrings[20] ?? Decode(20, 78, 15); }
        public static string StringAt21() { return cachedStrings[21] ?? Decode(21, 93, 41); }
        public static string StringAt22() { return cachedStrings[22] ?? Decode(22, 134, 32); }
        public static string StringAt23() { return cachedStrings[23] ?? Decode(23, 166, 47); }
        public static string StringAt24() { return cachedStrings[24] ?? Decode(24, 213, 21); }
        public static string StringAt26() { return cachedStrings[26] ?? Decode(26, 234, 50); }
        public static string StringAt27() { return cachedStrings[27] ?? Decode(27, 284, 31); }
        public static string StringAt28() { return cachedStrings[28] ?? Decode(28, 315, 49); }
        public static string StringAt29() { return cachedStrings[29] ?? Decode(29, 364, 19); }
        public static string StringAt30() { return cachedStrings[30] ?? Decode(30, 383, 51); }

        /// <summary>
        /// Runs once per application domain before any static member is used; each byte is XORed
        /// with its index and 170.
        /// </summary>
        static StringTable()
        {
            cachedStrings = new string[31];
            encodedData = new byte[] { 249, 206, 218, 192, 207, 195, 140, 221, 205, 209, 212, 129, 195, 213, 214, 202, 200, 129, 152, 234, 251, 243, 249, 254, 230, 147, 154, 145, 240, 229, 251, 248, 170, 220, 225, 231, 189, 189, 211, 221, 236, 211, 197, 239, 242, 238, 240, 252, 186, 204, 208, 220, 204, 218, 188, 211, 243, 254, 245, 177, 218, 222, 223, 208, 202, 204, 205, 193, 173, 160, 161, 200, 197, 173, 129, 140, 131, 207, 145, 150, 152, 219, 139, 156, 140, 150, 157, 145, 210, 131, 159, 131, 130, 163, 156, 144, 234, 175, 173, 191, 167, 172, 169, 237, 166, 170, 164, 225, 168, 168, 176, 229, 187, 181, 171, 174, 187, 173, 252, 175, 183, 162, 165, 180, 165, 163, 244, 174, 26, 17, 112, 27, 83, 1, 101, 67, 84, 66, 76, 72, 66, 7, 86, 64, 74, 87, 65, 25, 74, 80, 28, 79, 87, 66, 69, 84, 69, 67, 20, 78, 58, 49, 80, 59, 115, 33, 88, 101, 103, 35, 100, 100, 112, 110, 103, 96, 58, 105, 125, 127, 107, 108, 121, 121, 50, 97, 117, 96, 99, 114, 103, 97, 74, 16, 88, 83, 54, 93, 17, 77, 74, 16, 20, 0, 18, 18, 23, 69, 1, 74, 5, 80, 80, 54, 18, 11, 19, 31, 25, 21, 86, 4, 0, 20, 62, 62, 59, 105, 60, 42, 60, 33, 59, 109, 20, 41, 35, 103, 32, 32, 44, 50, 59, 60, 126, 59, 53, 57, 114, 61, 63, 37, 118, 54, 58, 38, 221, 206, 218, 137, 218, 199, 201, 141, 196, 209, 193, 204, 195, 135, 199, 202, 207, 213, 204, 153, 204, 218, 205, 200, 215, 192, 196, 159, 228, 210, 213, 209, 170, 255, 225, 228, 235, 224, 249, 249, 162, 236, 245, 245, 245, 238, 224, 224, 186, 250, 184, 235, 251, 238, 233, 248, 225, 231, 190, 216, 248, 225, 245, 249, 131, 143, 200, 129, 139, 142, 136, 136, 144, 217, 192, 132, 158, 151, 129, 134, 142, 158, 156, 217, 133, 207, 129, 221, 144, 138, 132, 148, 133, 219, 212, 135, 175, 168, 173, 160, 184, 170, 168, 237, 185, 242, 189, 239, 143, 169, 178, 164, 182, 178, 188, 249, 182, 186, 189, 185, 183, 161, 240, 146, 132, 148, 250, 129, 66, 78, 8, 77, 75, 89, 69, 78, 71, 3, 82, 68, 86, 72, 86, 81, 73, 27, 67, 9, 67, 31, 90, 79, 83, 94, 85, 66, 22, 85, 65, 65, 42, 99, 105, 122, 46, 97, 99, 45, 100, 113, 97, 108, 99, 39, 127, 52, 103, 53 };
            for (int i = 0; i < encodedData.Length; i++)
            {
                encodedData[i] = (byte)(encodedData[i] ^ i ^ 170);
            }
        }
    }
}
