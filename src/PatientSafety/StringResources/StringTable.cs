/*
 * Keeps the program's string constants in one byte array, which the static constructor decodes in
 * place. Numbered getters then hand out slices of it, caching each result. Each getter returns its
 * cached string, or calls Decode with its own index, byte offset and byte length. Decode turns
 * that slice into a UTF-8 string and stores it in cachedStrings. The static constructor runs
 * before any of these members is first used, so the array is decoded before any slice is read. The
 * HTTP client wrapper takes its app-setting keys and the parts of its physician query from here.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace StringResources
{
    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    internal class StringTable
    {
        /// <summary>
        /// Decoded in place once by the static constructor; after that, getters only read fixed
        /// slices of it and never change it.
        /// </summary>
        internal static byte[] encodedData;
        /// <summary>
        /// One slot per getter, indexed by the getter's number. A null slot means that string has
        /// not been decoded yet.
        /// </summary>
        internal static string[] cachedStrings;

        /// <summary>
        /// Offset and length count bytes, not characters, so a slice must cover whole UTF-8
        /// sequences. If two threads miss the cache at once, both decode the slice and store equal
        /// strings, and the later store replaces the earlier one.
        /// </summary>
        private static string Decode(int index, int offset, int length)
        {
            string value = Encoding.UTF8.GetString(encodedData, offset, length);
            cachedStrings[index] = value;
            return value;
        }

        /// <summary>
        /// Slices sit end to end: each offset is the previous offset plus the previous length. This
        /// one covers bytes 0 to 35, and GetString01 starts at 36. The last slice, GetString65,
        /// ends just before byte 779, so a new getter would start there and would need a larger
        /// cachedStrings.
        /// </summary>
        public static string GetString00() { return cachedStrings[0] ?? Decode(0, 0, 36); }
        public static string GetString01() { return cachedStrings[1] ?? Decode(1, 36, 8); }
        public static string GetString02() { return cachedStrings[2] ?? Decode(2, 44, 18); }
        public static string GetString03() { return cachedStrings[3] ?? Decode(3, 62, 20); }
        public static string GetString04() { return cachedStrings[4] ?? Decode(4, 82, 9); }
        public static string GetString05() { return cachedStrings[5] ?? Decode(5, 91, 15); }
        public static string GetString06() { return cachedStrings[6] ?? Decode(6, 106, 7); }
        public static string GetString07() { return cachedStrings[7] ?? Decode(7, 113, 6); }
        public static string GetString08() { return cachedStrings[8] ?? Decode(8, 119, 11); }
        public static string GetString09() { return cachedStrings[9] ?? Decode(9, 130, 25); }
        public static string GetString10() { return cachedStrings[10] ?? Decode(10, 155, 8); }
        public static string GetString11() { return cachedStrings[11] ?? Decode(11, 163, 10); }
        public static string GetString12() { return cachedStrings[12] ?? Decode(12, 173, 8); }
        public static string GetString13() { return cachedStrings[13] ?? Decode(13, 181, 5); }
        public static string GetString14() { return cachedStrings[14] ?? Decode(14, 186, 10); }
        public static string GetString15() { return cachedStrings[15] ?? Decode(15, 196, 7); }
        public static string GetString16() { return cachedStrings[16] ?? Decode(16, 203, 8); }
        public static string GetString17() { return cachedStrings[17] ?? Decode(17, 211, 7); }
        public static string GetString18() { return cachedStrings[18] ?? Decode(18, 218, 12); }
        public static string GetString19() { return cachedStrings[19] ?? Decode(19, 230, 9); }
        public static string GetString20() { return cachedStrings[20] ?? Decode(20, 239, 7); }
        public static string GetString21() { return cachedStrings[21] ?? Decode(21, 246, 11); }
        public static string GetString22() { return cachedStrings[22] ?? Decode(22, 257, 12); }
        public static string GetString23() { return cachedStrings[23] ?? Decode(23, 269, 3); }
        public static string GetString24() { return cachedStrings[24] ?? Decode(24, 272, 3); }
        /// <summary>
        /// A one-byte slice; several getters have length 1, and each yields a string built from
        /// exactly that one byte.
        /// </summary>
        public static string GetString25() { return cachedStrings[25] ?? Decode(25, 275, 1); }
        public static string GetString26() { return cachedStrings[26] ?? Decode(26, 276, 4); }
        public static string GetString27() { return cachedStrings[27] ?? Decode(27, 280, 9); }
        public static string GetString28() { return cachedStrings[28] ?? Decode(28, 289, 19); }
        public static string GetString29() { return cachedStrings[29] ?? Decode(29, 308, 7); }
        public static string GetString30() { return cachedStrings[30] ?? Decode(30, 315, 14); }
        public static string GetString31() { return cachedStrings[31] ?? Decode(31, 329, 9); }
        public static string GetString32() { return cachedStrings[32] ?? Decode(32, 338, 11); }
        public static string GetString33() { return cachedStrings[33] ?? Decode(33, 349, 14); }
        public static string GetString34() { return cachedStrings[34] ?? Decode(34, 363, 7); }
        public static string GetString35() { return cachedStrings[35] ?? Decode(35, 370, 24); }
        public static string GetString36() { return cachedStrings[36] ?? Decode(36, 394, 5); }
        public static string GetString37() { return cachedStrings[37] ?? Decode(37, 399, 4); }
        public static string GetString38() { return cachedStrings[38] ?? Decode(38, 403, 2); }
        public static string GetString39() { return cachedStrings[39] ?? Decode(39, 405, 2); }
        public static string GetString40() { return cachedStrings[40] ?? Decode(40, 407, 42); }
        /// <summary>
        /// The longest slice, 46 bytes from offset 449, ending where GetString42 begins at 495.
        /// </summary>
        public static string GetString41() { return cachedStrings[41] ?? Decode(41, 449, 46); }
        public static string GetString42() { return cachedStrings[42] ?? Decode(42, 495, 17); }
        public static string GetString43() { return cachedStrings[43] ?? Decode(43, 512, 30); }
        public static string GetString44() { return cachedStrings[44] ?? Decode(44, 542, 16); }
        public static string GetString45() { return cachedStrings[45] ?? Decode(45, 558, 1); }
        public static string GetString46() { return cachedStrings[46] ?? Decode(46, 559, 13); }
        public static string GetString47() { return cachedStrings[47] ?? Decode(47, 572, 6); }
        public static string GetString48() { return cachedStrings[48] ?? Decode(48, 578, 5); }
        public static string GetString49() { return cachedStrings[49] ?? Decode(49, 583, 6); }
        public static string GetString50() { return cachedStrings[50] ?? Decode(50, 589, 1); }
        public static string GetString51() { return cachedStrings[51] ?? Decode(51, 590, 1); }
        public static string GetString52() { return cachedStrings[52] ?? Decode(52, 591, 1); }
        /// <summary>
        /// Key of the private BaseAddress app setting in the HTTP client wrapper.
        /// </summary>
        public static string GetString53() { return cachedStrings[53] ?? Decode(53, 592, 24); }
        public static string GetString54() { return cachedStrings[54] ?? Decode(54, 616, 18); }
        public static string GetString55() { return cachedStrings[55] ?? Decode(55, 634, 32); }
        public static string GetString56() { return cachedStrings[56] ?? Decode(56, 666, 13); }
        public static string GetString57() { return cachedStrings[57] ?? Decode(57, 679, 14); }
        /// <summary>
        /// Entries 58 to 63 feed GetPhysicians: 58 and 63 are passed as actions, 59 joins the user
        /// ids, 60 is the query key, and 61 and 62 wrap the joined ids.
        /// </summary>
        public static string GetString58() { return cachedStrings[58] ?? Decode(58, 693, 6); }
        public static string GetString59() { return cachedStrings[59] ?? Decode(59, 699, 1); }
        public static string GetString60() { return cachedStrings[60] ?? Decode(60, 700, 2); }
        public static string GetString61() { return cachedStrings[61] ?? Decode(61, 702, 8); }
        public static string GetString62() { return cachedStrings[62] ?? Decode(62, 710, 2); }
        public static string GetString63() { return cachedStrings[63] ?? Decode(63, 712, 5); }
        /// <summary>
        /// Entries 64 and 65 are the app-setting keys read for SuperAdminUsername and
        /// SuperAdminPassword.
        /// </summary>
        public static string GetString64() { return cachedStrings[64] ?? Decode(64, 717, 31); }
        public static string GetString65() { return cachedStrings[65] ?? Decode(65, 748, 31); }

        /// <summary>
        /// Runs once, before the first access to any static member, so no getter can read the bytes
        /// while they are still encoded.
        /// </summary>
        static StringTable()
        {
            // Sized for the 66 getters, GetString00 to GetString65; a getter with a higher index
            // would throw IndexOutOfRangeException.
            cachedStrings = new string[66];
            encodedData = new byte[] { 209, 208, 136, 220, 221, 202, 222, 195, 195, 206, 197, 129, 155, 135, 223, 149, 199, 151, 152, 201, 223, 204, 207, 202, 221, 193, 212, 145, 139, 151, 207, 132, 247, 171, 245, 244, 198, 224, 255, 253, 235, 247, 225, 237, 214, 239, 253, 246, 243, 248, 241, 248, 240, 191, 204, 239, 243, 240, 228, 248, 245, 242, 221, 251, 142, 130, 158, 128, 138, 154, 141, 129, 194, 179, 136, 152, 149, 142, 135, 140, 155, 149, 171, 149, 155, 154, 140, 221, 190, 146, 146, 181, 147, 153, 128, 148, 166, 235, 152, 187, 175, 172, 184, 164, 161, 166, 136, 140, 131, 232, 128, 136, 159, 148, 170, 190, 151, 155, 131, 130, 130, 178, 164, 184, 179, 185, 160, 156, 110, 116, 71, 75, 68, 74, 79, 89, 2, 74, 83, 1, 72, 72, 80, 5, 91, 27, 107, 85, 91, 90, 76, 121, 83, 71, 81, 114, 89, 90, 89, 80, 100, 127, 123, 74, 124, 106, 109, 121, 103, 87, 105, 108, 99, 68, 101, 118, 127, 92, 77, 80, 90, 80, 110, 122, 91, 87, 69, 97, 122, 120, 117, 113, 63, 24, 13, 27, 62, 14, 24, 4, 7, 13, 20, 40, 8, 19, 1, 23, 10, 50, 60, 43, 27, 25, 25, 15, 59, 55, 34, 20, 7, 2, 29, 7, 47, 47, 12, 40, 58, 42, 31, 57, 35, 49, 52, 21, 47, 42, 33, 0, 52, 63, 12, 48, 51, 58, 9, 45, 62, 60, 49, 53, 21, 56, 33, 59, 222, 254, 216, 197, 193, 206, 200, 200, 198, 239, 193, 210, 210, 224, 225, 241, 234, 238, 236, 150, 238, 240, 239, 233, 193, 199, 209, 195, 194, 227, 221, 216, 239, 242, 241, 240, 247, 162, 193, 192, 175, 231, 228, 161, 206, 207, 190, 232, 247, 161, 235, 234, 251, 241, 248, 201, 251, 254, 245, 254, 228, 240, 245, 251, 131, 145, 137, 157, 135, 128, 130, 164, 134, 147, 129, 149, 143, 130, 138, 145, 179, 159, 138, 156, 152, 154, 142, 143, 155, 157, 151, 184, 146, 158, 154, 129, 175, 185, 184, 187, 171, 187, 165, 163, 165, 138, 164, 179, 163, 183, 171, 183, 174, 168, 185, 169, 174, 179, 181, 190, 179, 167, 185, 190, 184, 248, 187, 182, 94, 78, 92, 4, 93, 91, 94, 72, 67, 78, 76, 78, 65, 78, 74, 117, 94, 93, 23, 20, 19, 50, 54, 126, 93, 93, 68, 84, 88, 67, 25, 113, 99, 120, 120, 102, 125, 102, 120, 100, 109, 109, 58, 33, 96, 104, 118, 104, 55, 127, 121, 109, 127, 36, 60, 115, 115, 126, 117, 44, 52, 108, 36, 104, 72, 40, 7, 7, 26, 10, 2, 25, 79, 39, 9, 18, 22, 8, 23, 12, 14, 18, 23, 23, 68, 95, 26, 18, 0, 30, 93, 21, 23, 3, 21, 78, 106, 45, 33, 37, 43, 33, 45, 32, 39, 126, 98, 58, 118, 58, 102, 6, 53, 53, 44, 60, 48, 43, 113, 9, 43, 35, 53, 107, 118, 44, 100, 40, 199, 222, 196, 221, 199, 223, 205, 223, 214, 140, 198, 206, 212, 202, 137, 193, 219, 207, 217, 130, 158, 221, 211, 200, 220, 215, 209, 195, 207, 138, 213, 197, 250, 231, 225, 234, 239, 251, 229, 226, 236, 172, 234, 242, 233, 233, 190, 196, 239, 239, 240, 246, 236, 246, 230, 252, 230, 250, 255, 255, 212, 246, 231, 252, 137, 203, 132, 128, 131, 134, 152, 130, 132, 133, 147, 132, 146, 216, 217, 195, 168, 158, 136, 150, 140, 139, 177, 156, 156, 146, 151, 148, 132, 181, 149, 134, 175, 138, 172, 173, 188, 170, 191, 190, 138, 183, 180, 177, 148, 162, 181, 176, 191, 168, 172, 141, 183, 178, 185, 178, 167, 167, 152, 165, 162, 167, 132, 186, 89, 95, 101, 92, 66, 91, 69, 93, 67, 81, 84, 103, 73, 85, 73, 97, 91, 79, 89, 109, 87, 82, 89, 82, 71, 71, 119, 84, 66, 103, 80, 83, 94, 98, 101, 108, 97, 122, 120, 93, 109, 112, 116, 81, 98, 97, 80, 108, 119, 126, 119, 108, 106, 108, 116, 124, 96, 118, 116, 61, 127, 115, 111, 55, 78, 2, 6, 75, 84, 52, 49, 16, 23, 16, 5, 19, 21, 53, 1, 21, 21, 9, 12, 52, 31, 17, 29, 26, 23, 1, 35, 4, 6, 18, 6, 52, 46, 38, 33, 39, 27, 60, 41, 63, 44, 34, 45, 36, 20, 34, 52, 42, 40, 47, 21, 56, 48, 62, 59, 56, 32, 0, 37, 33, 51, 37, 21, 49, 199, 194, 198, 249, 207, 220, 223, 218, 205, 209, 196 };
            for (int i = 0; i < encodedData.Length; i++)
            {
                // XORs every byte in place with its own index and the constant 170. XOR undoes
                // itself, so running this loop a second time would return the data to its encoded
                // form. The index grows past 255, but once the result is cast back to byte, only
                // the low eight bits of the index and constant affect it.
                encodedData[i] = (byte)(encodedData[i] ^ i ^ 170);
            }
        }
    }
}
