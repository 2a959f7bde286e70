// Part of the report service stand-in (stubs/ReportService, see Program.cs), not the real service.
using System.Globalization;
using System.Text;

namespace ReportService;

record EdfSignal(string Label, double[] Values);

/// <summary>
/// Reads an EDF file (European Data Format: a 256-byte header, 256 bytes more per signal, then
/// data records of 16-bit little-endian samples, scaled linearly from digital to physical) with
/// its own code, apart from the program's EDF library, so that an upload checks that library.
/// </summary>
static class Edf {
    /// <summary>The signals' physical values and the recording's length in seconds, or null
    /// when the bytes are not a complete EDF file.</summary>
    public static (List<EdfSignal> Signals, double Seconds)? Read(byte[] bytes) {
        try {
            string Text(int offset, int length) => Encoding.ASCII.GetString(bytes, offset, length).Trim();
            double Number(int offset, int length) => double.Parse(Text(offset, length), CultureInfo.InvariantCulture);
            if (bytes.Length < 256 || Text(0, 8) != "0")
                return null;
            int headerBytes = (int)Number(184, 8), records = (int)Number(236, 8), count = (int)Number(252, 4);
            double duration = Number(244, 8);
            // Each per-signal field lies in one block after the first 256 bytes: field i of a
            // block that starts at start * count and holds width bytes a signal.
            double Field(int start, int width, int i) => Number(256 + start * count + width * i, width);
            var samples = Enumerable.Range(0, count).Select(i => (int)Field(216, 8, i)).ToArray();
            int recordBytes = samples.Sum() * 2;
            if (headerBytes != 256 * (count + 1) || records < 0 || bytes.Length < headerBytes + (long)records * recordBytes)
                return null;
            var signals = new List<EdfSignal>();
            for (int i = 0, at = 0; i < count; at += samples[i] * 2, i++) {
                double physicalMin = Field(104, 8, i), physicalMax = Field(112, 8, i), digitalMin = Field(120, 8, i), digitalMax = Field(128, 8, i);
                var values = new double[records * samples[i]];
                for (int r = 0; r < records; r++)
                    for (int s = 0; s < samples[i]; s++) {
                        short digital = BitConverter.ToInt16(bytes, headerBytes + r * recordBytes + at + s * 2);
                        values[r * samples[i] + s] = physicalMin + (digital - digitalMin) * (physicalMax - physicalMin) / (digitalMax - digitalMin);
                    }
                signals.Add(new EdfSignal(Text(256 + 16 * i, 16), values));
            }
            return (signals, records * duration);
        } catch (Exception e) when (e is FormatException or OverflowException or ArgumentException) {
            return null;
        }
    }
}
