using System;
using System.Collections.Generic;
using System.Linq;
using DalroLor;
using Xunit;

namespace SolroTiaTests {
    public class DalroLorTests {
        static readonly DateTime Night = new DateTime(2024, 5, 6, 22, 0, 0);

        /// <summary>Recordings of the test device, given the start, end and signals.</summary>
        static IOximeterRecording Recording(DateTime start, DateTime end, params OximeterSignal[] signals) {
            var recording = new TestOximeter().GetRecordings()[0];
            recording.StartTime = start;
            recording.EndTime = end;
            recording.Signals.AddRange(signals);
            return recording;
        }

        static OximeterSignal Signal(OximeterSignalType type, params float[] samples) {
            var signal = new OximeterSignal(type) { SampleRate = 1 };
            signal.Samples.AddRange(samples);
            return signal;
        }

        [Fact]
        public void SleepStudyTimesLeaveOutTheGaps() {
            var study = new SleepStudy();
            study.Add(Recording(Night, Night.AddHours(1)));
            study.Add(Recording(Night.AddHours(1.5), Night.AddHours(3)));

            Assert.Equal(Night, study.Start);
            Assert.Equal(Night.AddHours(3), study.End);
            Assert.Equal(TimeSpan.FromHours(2.5), study.Duration);
            Assert.Equal(TimeSpan.FromHours(1.5), study.GetDurationOfRecording(1));
            Assert.Equal(TimeSpan.Zero, study.GetDurationOfRecording(2));
        }

        [Fact]
        public void CombineAndPadRecordingsFillsEachSignalsGapsInStartOrder() {
            var late = Recording(Night.AddSeconds(10), DateTime.MinValue,
                Signal(OximeterSignalType.SPO2, 90, 91), Signal(OximeterSignalType.OximetryArtifact, 0, 0));
            var early = Recording(Night, DateTime.MinValue,
                Signal(OximeterSignalType.SPO2, 95, 96, 97), Signal(OximeterSignalType.OximetryArtifact, 1, 1, 1));

            var combined = IOximeterRecording.CombineAndPadRecordings(new List<IOximeterRecording> { late, early });

            Assert.Equal(Night, combined.StartTime);
            Assert.Equal(Night.AddSeconds(12), combined.EndTime);
            Assert.Equal(new float[] { 95, 96, 97, 0, 0, 0, 0, 0, 0, 0, 90, 91 }, combined.GetSignalBySignalType(OximeterSignalType.SPO2).Samples);
            Assert.Equal(new float[] { 1, 1, 1, 3, 3, 3, 3, 3, 3, 3, 0, 0 }, combined.GetSignalBySignalType(OximeterSignalType.OximetryArtifact).Samples);

            // Only the first recording carries a waveform: each signal is padded from its own end.
            Func<float, float[]> tenSeconds = value => Enumerable.Repeat(value, 10).ToArray();
            var wave = Signal(OximeterSignalType.Pleth, Enumerable.Repeat(5f, 20).ToArray());
            wave.SampleRate = 2;
            var mixed = IOximeterRecording.CombineAndPadRecordings(new List<IOximeterRecording> {
                Recording(Night, Night.AddSeconds(10), Signal(OximeterSignalType.SPO2, tenSeconds(90)), wave),
                Recording(Night.AddSeconds(20), Night.AddSeconds(30), Signal(OximeterSignalType.SPO2, tenSeconds(80))),
                Recording(Night.AddSeconds(40), Night.AddSeconds(50), Signal(OximeterSignalType.SPO2, tenSeconds(70))) });

            Assert.Equal(tenSeconds(90).Concat(tenSeconds(0)).Concat(tenSeconds(80)).Concat(tenSeconds(0)).Concat(tenSeconds(70)), mixed.GetSignalBySignalType(OximeterSignalType.SPO2).Samples);
            Assert.Equal(Enumerable.Repeat(5f, 20).Concat(new float[80]), mixed.GetSignalBySignalType(OximeterSignalType.Pleth).Samples);
            Assert.Equal(Night.AddSeconds(50), mixed.EndTime);

            // Only a later recording carries it: the waveform is padded from the study's start.
            var later = IOximeterRecording.CombineAndPadRecordings(new List<IOximeterRecording> {
                Recording(Night, Night.AddSeconds(10), Signal(OximeterSignalType.SPO2, tenSeconds(90))),
                Recording(Night.AddSeconds(20), Night.AddSeconds(30), Signal(OximeterSignalType.SPO2, tenSeconds(80)), wave) });

            Assert.Equal(new float[40].Concat(Enumerable.Repeat(5f, 20)), later.GetSignalBySignalType(OximeterSignalType.Pleth).Samples);
            Assert.Equal(tenSeconds(90).Concat(tenSeconds(0)).Concat(tenSeconds(80)), later.GetSignalBySignalType(OximeterSignalType.SPO2).Samples);
        }

        [Fact]
        public void GetEDFSignalTakesEachTypesRangeAndRefusesATypeWithoutOne() {
            Func<OximeterSignalType, float[]> range = type => {
                var signal = new OximeterSignal(type) { SampleRate = 75 }.GetEDFSignal();
                return new[] { signal.DigitalMinimum, signal.DigitalMaximum, signal.PhysicalMinimum, signal.PhysicalMaximum, signal.NumberOfSamplesPerDataRecord };
            };

            Assert.Equal(new float[] { 0, 100, 0, 100, 75 }, range(OximeterSignalType.SPO2));
            Assert.Equal(new float[] { 0, 300, 0, 300, 75 }, range(OximeterSignalType.Pulse));
            Assert.Equal(new float[] { -10, 10, -10, 10, 75 }, range(OximeterSignalType.OximetryArtifact));
            Assert.Equal(new float[] { -32768, 32767, -32768, 32767, 75 }, range(OximeterSignalType.Pleth));
            Assert.Throws<NotSupportedException>(() => new OximeterSignal(OximeterSignalType.EKG).GetEDFSignal());
        }
    }
}
