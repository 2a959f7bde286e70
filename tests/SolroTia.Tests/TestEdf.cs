using System;
using System.Globalization;
using System.IO;
using System.Text;

namespace SolroTiaTests {
    /// <summary>EDF files written apart from the program's EDF library, as other programs write them.</summary>
    static class TestEdf {
        /// <summary>Writes an EDF of one-second records, one sample a signal a record, each signal
        /// from 0 to its maximum at a tenth of a unit a step.</summary>
        public static void Write(string path, params (string Label, double Max, double[] Values)[] signals) {
            var header = new StringBuilder();
            void Field(object value, int width) => header.Append(Convert.ToString(value, CultureInfo.InvariantCulture).PadRight(width));
            void Fields(Func<(string Label, double Max, double[] Values), object> value, int width) {
                foreach (var signal in signals) Field(value(signal), width);
            }
            int records = signals[0].Values.Length;
            Field(0, 8); Field("X X X X", 80); Field("Startdate 06-MAY-2024 X X X", 80); Field("06.05.24", 8); Field("22.00.00", 8);
            Field(256 * (signals.Length + 1), 8); Field("", 44); Field(records, 8); Field(1, 8); Field(signals.Length, 4);
            Fields(s => s.Label, 16); Fields(s => "", 80); Fields(s => "", 8); Fields(s => 0, 8); Fields(s => s.Max, 8);
            Fields(s => 0, 8); Fields(s => s.Max * 10, 8); Fields(s => "", 80); Fields(s => 1, 8); Fields(s => "", 32);
            using (var writer = new BinaryWriter(File.Create(path))) {
                writer.Write(Encoding.ASCII.GetBytes(header.ToString()));
                for (int r = 0; r < records; r++)
                    foreach (var signal in signals) writer.Write((short)(signal.Values[r] * 10));
            }
        }
    }
}
