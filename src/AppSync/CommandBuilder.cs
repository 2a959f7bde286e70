using System;

namespace App.Sync
{
    /// <summary>The requests to the device (see FrameLayout).</summary>
    public class CommandBuilder
    {
        public const byte Status = 0x10, FramesInfo = 0x20, Frame = 0x21, Reset = 0x30, Erase = 0x40, Date = 0x50, Time = 0x51, Counter = 0x60, CounterCheck = 0x61;

        public byte[] Build(byte code, int number, byte[] body)
        {
            var frame = new byte[FrameLayout.PrefixSize + body.Length + FrameLayout.SuffixSize];
            frame[0] = FrameLayout.StartByte;
            frame[FrameLayout.CodeOffset] = code;
            frame[FrameLayout.NumberOffset] = (byte)(number >> 8);
            frame[FrameLayout.NumberOffset + 1] = (byte)number;
            frame[FrameLayout.LengthOffset] = (byte)(body.Length >> 8);
            frame[FrameLayout.LengthOffset + 1] = (byte)body.Length;
            body.CopyTo(frame, FrameLayout.PrefixSize);
            int crc = FrameCodec.Crc16(frame, 0, FrameLayout.PrefixSize + body.Length);
            frame[frame.Length - 2] = (byte)(crc >> 8);
            frame[frame.Length - 1] = (byte)crc;
            return frame;
        }

        public byte[] BuildStatusCommand() { return Build(Status, FrameLayout.InfoNumber, new byte[0]); }

        /// <summary>"Get FramesInfo": the reply carries the number of stored frames.</summary>
        public byte[] BuildFramesInfoCommand() { return Build(FramesInfo, FrameLayout.InfoNumber, new byte[0]); }

        /// <summary>"Get Frame": the frame's index goes in the number field.</summary>
        public byte[] BuildFrameCommand(int frameIndex) { return Build(Frame, frameIndex, new byte[0]); }

        public byte[] BuildResetCommand() { return Build(Reset, FrameLayout.InfoNumber, new byte[0]); }

        public byte[] BuildEraseCommand() { return Build(Erase, FrameLayout.InfoNumber, new byte[0]); }

        public byte[] BuildDateCommand(DateTime date) { return Build(Date, FrameLayout.InfoNumber, new[] { (byte)(date.Year - 2000), (byte)date.Month, (byte)date.Day }); }

        public byte[] BuildTimeCommand(DateTime time) { return Build(Time, FrameLayout.InfoNumber, new[] { (byte)time.Hour, (byte)time.Minute, (byte)time.Second }); }

        public byte[] BuildCounterCommand(byte code, uint value) { return Build(code, FrameLayout.InfoNumber, new[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value }); }
    }
}
