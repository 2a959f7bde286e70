namespace App.Sync
{
    /// <summary>
    /// Frames in both directions: start byte, code, status (0 = done), number (2 bytes, the frame
    /// index or InfoNumber), body length (2 bytes), body, CRC-16 (2 bytes). Numbers are big-endian.
    /// </summary>
    public static class FrameLayout
    {
        public const int PrefixSize = 7;
        public const int SuffixSize = 2;

        /// <summary>The longest run of equal readings still trusted: 30 s at one reading a second.</summary>
        public const int RepeatLimit = 30;

        public const byte StartByte = 0xA5;
        public const int CodeOffset = 1;
        public const int StatusOffset = 2;
        public const int NumberOffset = 3;
        public const int LengthOffset = 5;

        /// <summary>The number of every frame that is not a stored data frame.</summary>
        public const int InfoNumber = 0xFFFC;
    }
}
