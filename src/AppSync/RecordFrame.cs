namespace App.Sync
{
    /// <summary>
    /// How a frame request ended: Idle for a frame that arrived whole, Active for a bad CRC, Paused
    /// for no reply after the last retry, Finished for a first chunk too short to be a frame.
    /// </summary>
    public enum PollState { Idle, Active, Paused, Finished }

    /// <summary>One stored frame of the device, as received, or the way its request failed.</summary>
    public class RecordFrame
    {
        private byte[] data;
        public byte[] Data() { return data; }

        private PollState state;

        public bool IsValid() { return state == PollState.Idle; }

        public RecordFrame(int frameIndex, byte[] frame) { data = frame; state = PollState.Idle; }

        public RecordFrame(int frameIndex, PollState errorState) { data = new byte[0]; state = errorState; }
    }
}
