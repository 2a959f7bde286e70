using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using App.Sync;
using DalroLor;
using Oximetry;
using Xunit;

namespace OximetryTests
{
    /// <summary>Oximetry's OximeterDevice as the program joins it, on a driver for the emulator's port.</summary>
    public class DeviceTests
    {
        static readonly DateTime First = new DateTime(2024, 3, 1, 22, 0, 0), Second = new DateTime(2024, 3, 2, 1, 30, 0);

        /// <summary>Waits for a command's outcome: null on success.</summary>
        static Exception Outcome(TaskCompletionSource<Exception> outcome)
        {
            Assert.True(outcome.Task.Wait(TimeSpan.FromSeconds(60)), "no outcome");
            return outcome.Task.Result;
        }

        /// <summary>Starts the download and waits for its outcome: null on success.</summary>
        static Exception Download(OximeterDevice device)
        {
            var outcome = new TaskCompletionSource<Exception>();
            device.RecordingsUpdated += (sender, e) => outcome.TrySetResult(e.Error());
            Assert.True(device.IsConnected);
            device.StartDevice();
            return Outcome(outcome);
        }

        /// <summary>Runs a command and waits for StatusChanged: null on success.</summary>
        static Exception Command(OximeterDevice device, Action command)
        {
            var outcome = new TaskCompletionSource<Exception>();
            EventHandler<OximeterEventArgs> handler = (sender, e) => outcome.TrySetResult(e.Error());
            device.StatusChanged += handler;
            command();
            var error = Outcome(outcome);
            device.StatusChanged -= handler;
            return error;
        }

        static List<float> Samples(IOximeterRecording recording, OximeterSignalType type) { return recording.GetSignalBySignalType(type).Samples; }

        [Fact]
        public void DownloadsTheRecordingsAsSignalsOfOneSampleASecond()
        {
            using (var emulator = new Emulator())
            {
                var driver = new OximeterDriver(emulator.PortPath);
                var device = new OximeterDevice(driver);

                Assert.Null(Download(device));
                Assert.Equal(new[] { "SleepSat", "8N1", "1.00" }, new[] { driver.Mode(), driver.Parity(), driver.Version() });
                var recordings = device.GetRecordings();
                var study = new SleepStudy();
                study.Add(recordings[1]);
                study.Add(recordings[0]);

                Assert.Equal(new[] { First, Second }, recordings.Select(r => r.StartTime));
                Assert.Equal(new[] { First.AddSeconds(149), Second.AddSeconds(44) }, recordings.Select(r => r.EndTime));
                var first = recordings[0];
                Assert.All(first.Signals, signal => Assert.Equal(1.0, signal.SampleRate));
                Assert.All(first.Signals, signal => Assert.Equal(150, signal.Samples.Count));
                Assert.Equal(new float[] { 95.0f, 95.1f, 95.2f, 0, 95.5f, 0 }, new[] { 0, 1, 2, 40, 45, 100 }.Select(i => Samples(first, OximeterSignalType.SPO2)[i]));
                Assert.Equal(new float[] { 60, 61, 0, 63 }, new[] { 0, 1, 40, 45 }.Select(i => Samples(first, OximeterSignalType.Pulse)[i]));
                Assert.Equal(Enumerable.Range(0, 150).Select(i => i >= 40 && i < 45 || i >= 100 && i < 140 ? 3f : 0f), Samples(first, OximeterSignalType.OximetryArtifact));
                Assert.Equal(new[] { Second, First }, device.GetAndInterpretRecordings(study).Select(r => r.StartTime));
            }
        }

        [Fact]
        public void IsConnectedOpensThePortOrAnswersFalse()
        {
            using (var emulator = new Emulator())
            {
                Assert.True(new OximeterDevice(new OximeterDriver(emulator.PortPath)).IsConnected);
                Assert.False(new OximeterDevice(new OximeterDriver("/dev/no-such-port")).IsConnected);
            }
        }

        [Fact]
        public void SetsTheClockAndErasesTheRecordings()
        {
            using (var emulator = new Emulator())
            {
                var device = new OximeterDevice(new OximeterDriver(emulator.PortPath));
                Assert.True(device.IsConnected);

                Assert.Null(Command(device, () => device.Clock = new DateTime(2024, 5, 6, 22, 15, 30)));
                Assert.Null(Command(device, () => device.Clear()));

                Assert.Equal(new[] { "date 2024-05-06", "time 22:15:30", "reset", "erase", "reset" }, emulator.Log());
                Assert.Null(Download(device));
                Assert.Empty(device.GetRecordings());
            }
        }

        [Fact]
        public void SetCounterCompletesWithItsEvent()
        {
            using (var emulator = new Emulator())
            {
                var driver = new OximeterDriver(emulator.PortPath);
                var outcome = new TaskCompletionSource<Exception>();
                driver.AddCounterRead((sender, e) => outcome.TrySetResult(e.Error()));
                Assert.True(driver.Connect());

                driver.SetCounter(123456);

                Assert.Null(Outcome(outcome));
                Assert.Equal(new[] { "counter 123456", "reset" }, emulator.Log());
            }
        }

        [Fact]
        public void AFrameWithABadCrcIsKeptAsAnErrorAndTheDownloadGoesOn()
        {
            using (var emulator = new Emulator("--corrupt 1"))
            {
                var device = new OximeterDevice(new OximeterDriver(emulator.PortPath));

                Assert.Null(Download(device));

                Assert.Equal(new[] { First, First.AddSeconds(120), Second }, device.GetRecordings().Select(r => r.StartTime));
                Assert.Equal(new[] { true, true, false }, device.GetRecordings().Select(r => r.HasPotentialDataLoss));
            }
        }

        [Fact]
        public void AFrameTheDeviceDoesNotHaveEndsTheDownloadNamingTotalAndIndex()
        {
            using (var emulator = new Emulator("--lie 1"))
            {
                var error = Download(new OximeterDevice(new OximeterDriver(emulator.PortPath)));

                Assert.NotNull(error);
                Assert.Contains("5", error.Message);
                Assert.Contains("4", error.Message);
            }
        }

        [Fact]
        public void ADeviceThatStopsAnsweringEndsTheDownloadAfterTheRetries()
        {
            using (var dropping = new Emulator("--drop 2"))
            using (var silent = new Emulator("--silent"))
            using (var cut = new Emulator("--cut 1"))
            {
                var device = new OximeterDevice(new OximeterDriver(dropping.PortPath));

                Assert.Null(Download(device));
                Assert.Equal(new[] { First, Second }, device.GetRecordings().Select(r => r.StartTime));
                Assert.Equal(new[] { true, true }, device.GetRecordings().Select(r => r.HasPotentialDataLoss));
                Assert.Equal(4, dropping.Log().Count(line => line == "drop 2"));
                Assert.NotNull(Download(new OximeterDevice(new OximeterDriver(silent.PortPath))));
                // A frame that stops halfway is asked for again.
                Assert.Null(Download(new OximeterDevice(new OximeterDriver(cut.PortPath))));
                Assert.Contains("cut 1", cut.Log());
            }
        }
    }
}
