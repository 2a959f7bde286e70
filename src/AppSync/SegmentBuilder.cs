using System;
using System.Collections.Generic;
using System.Linq;

namespace App.Sync
{
    /// <summary>
    /// The frames of one download, and the recordings built from them. A data frame's body holds
    /// its first reading's time (year - 2000, month, day, hour, minute, second), a flags byte
    /// (FirstFrame, LastFrame of a recording) and 4 bytes a reading, one a second: SpO2 whole
    /// percent, tenths digit, pulse rate, status (bit 0: no measurement).
    /// </summary>
    public class SegmentBuilder
    {
        private const int FirstFrame = 1, LastFrame = 2, TimeSize = 6, ReadingSize = 4;

        private int total;
        public int Total() { return total; }

        private List<RecordFrame> frames = new List<RecordFrame>();
        public List<RecordFrame> Frames() { return frames; }

        private List<RecordSeries> recordings = new List<RecordSeries>();
        public List<RecordSeries> GetRecordings() { return recordings; }

        public SegmentBuilder(int count) { total = count; }

        /// <summary>
        /// A recording runs from a frame flagged first to one flagged last. A lost frame (an error,
        /// or a body that does not decode) ends the open recording, and it and the recording the
        /// next frame opens are flagged, as is one that a frame not flagged first opens.
        /// </summary>
        public void Build()
        {
            recordings = new List<RecordSeries>();
            List<Reading> readings = null;
            int framesInSeries = 0;
            bool start = false, flag = false, lost = false;
            foreach (RecordFrame frame in frames)
            {
                int flags = 0;
                List<Reading> decoded = frame.IsValid() ? Decode(FrameCodec.Body(frame.Data()), out flags) : null;
                if (decoded == null)
                {
                    Emit(readings, framesInSeries, start, false, true);
                    readings = null;
                    lost = true;
                    continue;
                }
                bool first = (flags & FirstFrame) != 0;
                if (readings == null || first)
                {
                    Emit(readings, framesInSeries, start, false, true);
                    readings = new List<Reading>();
                    framesInSeries = 0;
                    start = first;
                    flag = lost || !first;
                }
                readings.AddRange(decoded);
                framesInSeries++;
                lost = false;
                if ((flags & LastFrame) != 0)
                {
                    Emit(readings, framesInSeries, start, true, flag);
                    readings = null;
                }
            }
            Emit(readings, framesInSeries, start, false, true);
        }

        /// <summary>Keeps a recording that holds readings; one without any is never made.</summary>
        private void Emit(List<Reading> readings, int framesInSeries, bool start, bool end, bool flag)
        {
            if (readings != null && readings.Count > 0)
                recordings.Add(new RecordSeries(framesInSeries, readings, start, end, flag, readings.All(r => r.IsError())));
        }

        private static List<Reading> Decode(byte[] body, out int flags)
        {
            flags = 0;
            if (body.Length < TimeSize + 1 || (body.Length - TimeSize - 1) % ReadingSize != 0)
                return null;
            DateTime time;
            try
            {
                time = new DateTime(2000 + body[0], body[1], body[2], body[3], body[4], body[5]);
            }
            catch (ArgumentOutOfRangeException)
            {
                return null;
            }
            flags = body[TimeSize];
            var readings = new List<Reading>();
            for (int at = TimeSize + 1; at < body.Length; at += ReadingSize)
                readings.Add(new Reading(time.AddSeconds(readings.Count), body[at], body[at + 1], body[at + 2], (body[at + 3] & 1) != 0));
            return readings;
        }
    }
}
