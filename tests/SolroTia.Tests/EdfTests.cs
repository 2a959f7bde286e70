using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DalroLor;
using SolroTia.EDF;
using Xunit;

namespace SolroTiaTests {
    public class EdfTests {
        static OximeterSignal Signal(OximeterSignalType type, double rate, params float[] samples) {
            var signal = new OximeterSignal(type) { SampleRate = rate };
            signal.Samples.AddRange(samples);
            return signal;
        }

        static EDFFile Read(byte[] bytes) {
            var file = new EDFFile();
            file.readStream(new StreamReader(new MemoryStream(bytes)));
            return file;
        }

        [Fact]
        public void OximeterSignalsWrittenAsEdfReadBack() {
            var spo2 = Signal(OximeterSignalType.SPO2, 1, 97, 96, 94);
            var pleth = Signal(OximeterSignalType.Pleth, 3, 1, -2, 3, -4, 5, -6, 7, -8);
            var pulse = Signal(OximeterSignalType.Pulse, 1, 61.3f, 62.7f, 180.25f);
            var file = new EDFFile();
            file.Header.StartDateTime = new DateTime(2024, 5, 6, 22, 15, 30);
            file.addSignal(spo2.GetEDFSignal(), spo2.Samples);
            file.addSignal(pleth.GetEDFSignal(), pleth.Samples);
            file.addSignal(pulse.GetEDFSignal(32767, -32768, 300, 0), pulse.Samples);

            var read = Read(file.getEDFFileBytes());
            var signals = read.Header.Signals;

            Assert.Equal(new[] { "SPO2", "Pleth", "Pulse" }, signals.Select(s => s.Label));
            Assert.Equal(new[] { 1, 3, 1 }, signals.Select(s => s.NumberOfSamplesPerDataRecord));
            Assert.Equal(new DateTime(2024, 5, 6, 22, 15, 30), read.Header.StartDateTime);
            Assert.Equal(1, read.Header.DurationOfDataRecordInSeconds);
            Assert.Equal(3, read.DataRecords.Count);
            Assert.Equal(new float[] { 97, 96, 94 }, read.retrieveSignalSampleValues(signals[0]));
            Assert.Equal(new float[] { 1, -2, 3, -4, 5, -6, 7, -8, 0 }, read.retrieveSignalSampleValues(signals[1]));
            Assert.All(read.retrieveSignalSampleValues(signals[2]).Zip(pulse.Samples, (back, written) => back - written),
                       difference => Assert.InRange(difference, -300f / 65535, 300f / 65535));
        }

        [Fact]
        public void ForeignLabelsThatRepeatKeepTheirOwnSamplesAfterARename() {
            var path = Path.GetTempFileName();
            TestEdf.Write(path, ("Snore", 100, new double[] { 1, 2 }), ("Snore", 100, new double[] { 3, 4 }));
            var file = new EDFFile();
            file.readFile(path);
            var signals = file.Header.Signals;

            signals[0].Label = SignalType.Snore.ToString() + "1";

            Assert.NotEqual(signals[0].IndexNumberWithLabel, signals[1].IndexNumberWithLabel);
            Assert.Equal(new float[] { 1, 2 }, file.retrieveSignalSampleValues(signals[0]));
            Assert.Equal(new float[] { 3, 4 }, file.DataRecords.SelectMany(record => record[signals[1].IndexNumberWithLabel]));
        }

        [Fact]
        public void ASignalDeletedFromAReadFileLeavesTheRestWhenWrittenAgain() {
            var path = Path.GetTempFileName();
            TestEdf.Write(path, ("SaO2", 100, new double[] { 95, 94 }), ("Flow", 100, new double[] { 5, 6 }), ("Pulse", 300, new double[] { 60, 61 }));
            var file = new EDFFile();
            file.readFile(path);

            file.deleteSignal(file.Header.Signals[1]);
            var read = Read(file.getEDFFileBytes());

            Assert.Equal(new[] { "SaO2", "Pulse" }, read.Header.Signals.Select(s => s.Label));
            Assert.Equal(new float[] { 95, 94 }, read.retrieveSignalSampleValues(read.Header.Signals[0]));
            Assert.Equal(new float[] { 60, 61 }, read.retrieveSignalSampleValues(read.Header.Signals[1]));
            Assert.Equal(new DateTime(2024, 5, 6, 22, 0, 0), read.Header.StartDateTime);
        }
    }
}
