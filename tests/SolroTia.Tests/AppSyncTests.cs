using System;
using System.Collections.Generic;
using System.Linq;
using App.Sync;
using Xunit;

namespace SolroTiaTests {
    public class AppSyncTests {
        static readonly DateTime Night = new DateTime(2024, 3, 1, 22, 0, 0);

        static IEnumerable<Reading> Run(int count, int saturation, int pulse) {
            return Enumerable.Range(0, count).Select(i => new Reading(Night, saturation, 5, pulse, false));
        }

        [Fact]
        public void RecordSeriesMarksOnlyRunsOfEqualReadingsLongerThanTheLimitAsLost() {
            var readings = Run(FrameLayout.RepeatLimit + 1, 93, 70)
                .Concat(Run(FrameLayout.RepeatLimit, 94, 70))
                .Concat(new[] { new Reading(Night, 0, 0, 0, true) })
                .Concat(Run(20, 94, 71)).Concat(new[] { new Reading(Night, 0, 0, 0, true) }).Concat(Run(20, 94, 71))
                .ToList();

            var series = new RecordSeries(1, readings, true, true, false, false);

            Assert.Equal(Enumerable.Repeat(true, FrameLayout.RepeatLimit + 1), series.Records().Take(FrameLayout.RepeatLimit + 1).Select(r => r.IsRepeated()));
            Assert.DoesNotContain(series.Records().Skip(FrameLayout.RepeatLimit + 1), r => r.IsRepeated());
        }
    }
}
