/*
 * A sleep test record with start and end times and a text payload, ordered by start time.
 */
using System;

namespace PatientSafety {
    public class SleepData : IComparable {
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public string TestData { get; set; }

        /// <summary>
        /// Compares StartDate only, so sorting a list of these arranges them by start time. Null or
        /// any other type throws an ArgumentException.
        /// </summary>
        public int CompareTo(object obj) {
            if (!(obj is SleepData)) {
                throw new ArgumentException("Object needs to be of type SleepData");
            }

            SleepData sd = (SleepData)obj;
            return this.StartDate.CompareTo(sd.StartDate);
        }
    }
}
