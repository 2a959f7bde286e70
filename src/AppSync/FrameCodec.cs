using System;
using System.IO.Ports;
using System.Text;

namespace App.Sync
{
    /// <summary>Reads, checks and converts the bytes of frames (see FrameLayout).</summary>
    public class FrameCodec
    {
        /// <summary>
        /// True when the bytes start with a whole frame whose CRC matches; any array is accepted,
        /// and bytes after the CRC are ignored.
        /// </summary>
        public bool IsValidFrame(byte[] frame)
        {
            if (frame.Length < FrameLayout.PrefixSize + FrameLayout.SuffixSize || frame[0] != FrameLayout.StartByte)
                return false;
            int end = FrameLayout.PrefixSize + BodyLength(frame);
            return frame.Length >= end + FrameLayout.SuffixSize && Crc16(frame, 0, end) == (frame[end] << 8 | frame[end + 1]);
        }

        /// <summary>Reads from the port until the array is full.</summary>
        public void ReadExactly(SerialPort port, byte[] data)
        {
            for (int read = 0; read < data.Length; )
                read += port.Read(data, read, data.Length - read);
        }

        /// <summary>Two hexadecimal digits a byte, without separators.</summary>
        public string ToHexString(byte[] data)
        {
            var text = new StringBuilder(data.Length * 2);
            foreach (byte value in data)
                text.Append(value.ToString("X2"));
            return text.ToString();
        }

        public int ParseHex(string hex) { return Convert.ToInt32(hex, 16); }

        public byte[] Slice(byte[] data, int offset, int count)
        {
            var part = new byte[count];
            Array.Copy(data, offset, part, 0, count);
            return part;
        }

        public static int BodyLength(byte[] frame) { return frame[FrameLayout.LengthOffset] << 8 | frame[FrameLayout.LengthOffset + 1]; }

        public static byte[] Body(byte[] frame) { return new FrameCodec().Slice(frame, FrameLayout.PrefixSize, BodyLength(frame)); }

        /// <summary>CRC-16/CCITT-FALSE: polynomial 0x1021, initial value 0xFFFF, not reflected.</summary>
        public static int Crc16(byte[] data, int offset, int count)
        {
            int crc = 0xFFFF;
            for (int i = offset; i < offset + count; i++)
            {
                crc ^= data[i] << 8;
                for (int bit = 0; bit < 8; bit++)
                    crc = (crc & 0x8000) != 0 ? (crc << 1 ^ 0x1021) & 0xFFFF : crc << 1 & 0xFFFF;
            }
            return crc;
        }
    }
}
