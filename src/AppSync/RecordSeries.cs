/*
 * Holds a series of readings with a stated total and four flags, and at construction marks as
 * repeated every reading in a long run of matching values. The constructor copies the list,
 * records its size as GroupSize, then scans it once with MarkRepeatedRecords, which hands each
 * closed run to FlagRun. Only the list is copied: the Reading objects are shared, so the
 * IsRepeated marks also show on the caller's readings.
 */
using System;
using System.Collections.Generic;

namespace App.Sync
{
    public class RecordSeries
    {
        #region Properties
        private int count;
        public int Count() { return count; }
        private void Count(int value) { count = value; }

        /// <summary>
        /// An empty list makes index 0 throw ArgumentOutOfRangeException, and LastTime does the
        /// same, so both need at least one reading.
        /// </summary>
        public DateTime FirstTime() { return Records()[0].Timestamp(); }

        public DateTime LastTime() { return Records()[Records().Count - 1].Timestamp(); }

        private List<Reading> records;
        public List<Reading> Records() { return records; }
        private void Records(List<Reading> value) { records = value; }

        private bool hasStart;
        public bool HasStart() { return hasStart; }
        private void HasStart(bool value) { hasStart = value; }

        private bool hasEnd;
        public bool HasEnd() { return hasEnd; }
        private void HasEnd(bool value) { hasEnd = value; }

        private bool flagged;
        public bool Flagged() { return flagged; }
        private void Flagged(bool value) { flagged = value; }

        private bool isStable;
        public bool IsStable() { return isStable; }
        private void IsStable(bool value) { isStable = value; }

        private int groupSize;
        public int GroupSize() { return groupSize; }
        private void GroupSize(int value) { groupSize = value; }
        #endregion

        #region Constructors
        public RecordSeries(int total, List<Reading> readings, bool start, bool end, bool flag, bool stable)
        {
            Count(total);
            Records(new List<Reading>(readings));
            HasStart(start);
            HasEnd(end);
            Flagged(flag);
            IsStable(stable);
            // GroupSize is the actual number of readings and need not equal the total passed in as
            // Count.
            GroupSize(readings.Count);
            MarkRepeatedRecords();
        }
        #endregion

        #region Private Methods
        /// <summary>Marks as repeated the runs of equal readings longer than the limit</summary>
        private void MarkRepeatedRecords()
        {
            // A run starts only at a non-error reading and grows while Saturation, Tenths and Pulse
            // match the run's first reading.
            int runLength = -1;
            // -1 and null mean no run is open; FlagRun is only called while first is set, so it
            // never receives these values.
            int runStart = -1;
            Reading first = null;

            // Example with A a repeated value and E an error, readings A A A E A B: run (0,3) is
            // closed at E and passed to FlagRun; A at 4 starts run (4,1), which B closes, and B
            // starts run (5,1) that is never passed on.
            for (int index = 0; index < Records().Count; index++)
            {
                // Runs close only when a later reading breaks them, so a run still open at the
                // last reading is flagged from inside the matching branch.
                bool isLast = index == Records().Count - 1;
                Reading current = Records()[index];

                if (first == null)
                {
                    // a new run starts only with a reading without error
                    if (!current.IsError())
                    {
                        runLength = 1;
                        runStart = index;
                        first = current;
                    }
                    continue;
                }

                if (current.IsError())
                {
                    // a reading with an error ends the current run
                    FlagRun(runStart, runLength);
                    runLength = -1;
                    runStart = -1;
                    first = null;
                    continue;
                }

                // Each reading is compared with the run's first reading, not with the one just
                // before it.
                bool sameValue = first.Saturation() == current.Saturation() && first.Tenths() == current.Tenths();
                bool sameStatus = first.Pulse() == current.Pulse();

                if (sameValue & sameStatus)
                {
                    runLength++;
                    if (isLast)
                        FlagRun(runStart, runLength);
                }
                else
                {
                    FlagRun(runStart, runLength);
                    runLength = 1;
                    runStart = index;
                    first = current;
                }
            }
        }

        /// <summary>Marks the run's readings if it is longer than the limit</summary>
        private void FlagRun(int start, int length)
        {
            // The limit is exclusive: with a limit of 3, a run of 3 readings stays unmarked and a
            // run of 4 is marked in full.
            if (length <= FrameLayout.RepeatLimit)
                return;

            for (int index = start; index < start + length; index++)
                Records()[index].IsRepeated(true);
        }
        #endregion
    }
}
