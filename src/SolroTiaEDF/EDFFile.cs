using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace SolroTia.EDF
{
    /// <summary>
    /// Reads and writes EDF files (European Data Format): a 256-byte header, 256 bytes more per
    /// signal, then data records holding each signal's 16-bit little-endian samples in turn.
    /// In memory the records hold physical values, scaled linearly from the digital ones.
    /// </summary>
    public class EDFFile
    {
        private int signalsAdded;

        public EDFHeader Header { get; } = new EDFHeader();
        public List<EDFDataRecord> DataRecords { get; } = new List<EDFDataRecord>();

        public void readFile(string path)
        {
            using (FileStream stream = File.OpenRead(path))
            {
                read(stream);
            }
        }

        /// <summary>
        /// Reads the bytes under the reader, from the start when the stream can seek; decoding
        /// them as text would destroy the samples.
        /// </summary>
        public void readStream(StreamReader reader)
        {
            reader.DiscardBufferedData();
            if (reader.BaseStream.CanSeek)
            {
                reader.BaseStream.Position = 0;
            }
            read(reader.BaseStream);
        }

        /// <summary>
        /// Every value of the signal, record after record.
        /// </summary>
        public List<float> retrieveSignalSampleValues(EDFSignal signal)
        {
            List<float> values = new List<float>();
            foreach (EDFDataRecord record in DataRecords)
            {
                values.AddRange(record[signal.IndexNumberWithLabel]);
            }
            return values;
        }

        public void deleteSignal(EDFSignal signal)
        {
            Header.Signals.Remove(signal);
            foreach (EDFDataRecord record in DataRecords)
            {
                record.Remove(signal.IndexNumberWithLabel);
            }
        }

        /// <summary>
        /// Adds a signal with its samples, NumberOfSamplesPerDataRecord a record. Records are added
        /// as needed, and every signal's samples missing at the end read 0, no reading.
        /// </summary>
        public void addSignal(EDFSignal signal, IList<float> samples)
        {
            addToHeader(signal);
            int perRecord = signal.NumberOfSamplesPerDataRecord;
            int records = (samples.Count + perRecord - 1) / perRecord;
            while (DataRecords.Count < records)
            {
                EDFDataRecord record = new EDFDataRecord();
                foreach (EDFSignal other in Header.Signals)
                {
                    record[other.IndexNumberWithLabel] = new List<float>(new float[other.NumberOfSamplesPerDataRecord]);
                }
                DataRecords.Add(record);
            }
            for (int r = 0; r < DataRecords.Count; r++)
            {
                DataRecords[r][signal.IndexNumberWithLabel] = Enumerable.Range(r * perRecord, perRecord)
                    .Select(i => i < samples.Count ? samples[i] : 0).ToList();
            }
        }

        public byte[] getEDFFileBytes()
        {
            List<EDFSignal> signals = Header.Signals;
            StringBuilder text = new StringBuilder();
            Action<string, int> field = (value, width) => text.Append((value ?? "").PadRight(width).Substring(0, width));
            field("0", 8);
            field(Header.PatientIdentification, 80);
            field(Header.RecordingIdentification, 80);
            field(Header.StartDateTime.ToString("dd.MM.yy", CultureInfo.InvariantCulture), 8);
            field(Header.StartDateTime.ToString("HH.mm.ss", CultureInfo.InvariantCulture), 8);
            field((256 * (signals.Count + 1)).ToString(CultureInfo.InvariantCulture), 8);
            field("", 44);
            field(DataRecords.Count.ToString(CultureInfo.InvariantCulture), 8);
            field(Header.DurationOfDataRecordInSeconds.ToString(CultureInfo.InvariantCulture), 8);
            field(signals.Count.ToString(CultureInfo.InvariantCulture), 4);
            signals.ForEach(s => field(s.Label, 16));
            signals.ForEach(s => field(s.TransducerType, 80));
            signals.ForEach(s => field(s.PhysicalDimension, 8));
            signals.ForEach(s => field(number(s.PhysicalMinimum), 8));
            signals.ForEach(s => field(number(s.PhysicalMaximum), 8));
            signals.ForEach(s => field(number(s.DigitalMinimum), 8));
            signals.ForEach(s => field(number(s.DigitalMaximum), 8));
            signals.ForEach(s => field(s.Prefiltering, 80));
            signals.ForEach(s => field(s.NumberOfSamplesPerDataRecord.ToString(CultureInfo.InvariantCulture), 8));
            signals.ForEach(s => field("", 32));

            using (MemoryStream bytes = new MemoryStream())
            using (BinaryWriter writer = new BinaryWriter(bytes))
            {
                writer.Write(Encoding.ASCII.GetBytes(text.ToString()));
                foreach (EDFDataRecord record in DataRecords)
                {
                    foreach (EDFSignal signal in signals)
                    {
                        List<float> values = record[signal.IndexNumberWithLabel];
                        if (values.Count != signal.NumberOfSamplesPerDataRecord)
                        {
                            throw new InvalidOperationException("A data record holds " + values.Count + " samples of " + signal.Label + " instead of " + signal.NumberOfSamplesPerDataRecord);
                        }
                        // The writer scales with the physical range as the header holds it, so a
                        // reader's scaling is this quantisation's inverse.
                        double physicalMinimum = parse(number(signal.PhysicalMinimum)), physicalMaximum = parse(number(signal.PhysicalMaximum));
                        foreach (float value in values)
                        {
                            double digital = physicalMaximum == physicalMinimum ? signal.DigitalMinimum
                                : signal.DigitalMinimum + (value - physicalMinimum) * (signal.DigitalMaximum - signal.DigitalMinimum) / (physicalMaximum - physicalMinimum);
                            digital = Math.Max(signal.DigitalMinimum, Math.Min(signal.DigitalMaximum, Math.Round(digital, MidpointRounding.AwayFromZero)));
                            writer.Write((short)Math.Max(short.MinValue, Math.Min(short.MaxValue, digital)));
                        }
                    }
                }
                writer.Flush();
                return bytes.ToArray();
            }
        }

        private void read(Stream stream)
        {
            BinaryReader reader = new BinaryReader(stream);
            Func<int, string> text = width => Encoding.ASCII.GetString(reader.ReadBytes(width)).Trim();
            text(8);
            Header.PatientIdentification = text(80);
            Header.RecordingIdentification = text(80);
            string[] date = text(8).Split('.');
            string[] time = text(8).Split('.', ':');
            int year = int.Parse(date[2], CultureInfo.InvariantCulture);
            // EDF's two-digit years cover 1985 to 2084.
            Header.StartDateTime = new DateTime(year >= 85 ? 1900 + year : 2000 + year, int.Parse(date[1], CultureInfo.InvariantCulture), int.Parse(date[0], CultureInfo.InvariantCulture),
                int.Parse(time[0], CultureInfo.InvariantCulture), int.Parse(time[1], CultureInfo.InvariantCulture), int.Parse(time[2], CultureInfo.InvariantCulture));
            text(8);
            text(44);
            int records = int.Parse(text(8), CultureInfo.InvariantCulture);
            double duration = parse(text(8));
            if (duration < 1 || duration != Math.Floor(duration))
            {
                throw new NotSupportedException("Data records of " + duration + " s are not whole seconds");
            }
            Header.DurationOfDataRecordInSeconds = (int)duration;
            int count = int.Parse(text(4), CultureInfo.InvariantCulture);

            Header.Signals.Clear();
            DataRecords.Clear();
            List<EDFSignal> signals = Enumerable.Range(0, count).Select(i => new EDFSignal()).ToList();
            signals.ForEach(s => s.Label = text(16));
            signals.ForEach(s => s.TransducerType = text(80));
            signals.ForEach(s => s.PhysicalDimension = text(8));
            signals.ForEach(s => s.PhysicalMinimum = (float)parse(text(8)));
            signals.ForEach(s => s.PhysicalMaximum = (float)parse(text(8)));
            signals.ForEach(s => s.DigitalMinimum = (float)parse(text(8)));
            signals.ForEach(s => s.DigitalMaximum = (float)parse(text(8)));
            signals.ForEach(s => s.Prefiltering = text(80));
            signals.ForEach(s => s.NumberOfSamplesPerDataRecord = int.Parse(text(8), CultureInfo.InvariantCulture));
            signals.ForEach(s => text(32));
            signals.ForEach(addToHeader);

            // A count of -1 (unknown) reads to the end; a record cut short is left out.
            int recordBytes = signals.Sum(s => s.NumberOfSamplesPerDataRecord) * 2;
            for (int r = 0; r != records; r++)
            {
                byte[] bytes = reader.ReadBytes(recordBytes);
                if (bytes.Length < recordBytes || recordBytes == 0)
                {
                    break;
                }
                EDFDataRecord record = new EDFDataRecord();
                int at = 0;
                foreach (EDFSignal signal in signals)
                {
                    double gain = signal.DigitalMaximum == signal.DigitalMinimum ? 0
                        : (signal.PhysicalMaximum - signal.PhysicalMinimum) / (signal.DigitalMaximum - signal.DigitalMinimum);
                    List<float> values = new List<float>(signal.NumberOfSamplesPerDataRecord);
                    for (int i = 0; i < signal.NumberOfSamplesPerDataRecord; i++, at += 2)
                    {
                        values.Add((float)(signal.PhysicalMinimum + (BitConverter.ToInt16(bytes, at) - signal.DigitalMinimum) * gain));
                    }
                    record[signal.IndexNumberWithLabel] = values;
                }
                DataRecords.Add(record);
            }
        }

        private void addToHeader(EDFSignal signal)
        {
            signal.IndexNumberWithLabel = signalsAdded++ + ":" + signal.Label;
            Header.Signals.Add(signal);
        }

        /// <summary>
        /// The shortest text of the value that fits a header field of 8 characters.
        /// </summary>
        private static string number(float value)
        {
            string text = value.ToString("R", CultureInfo.InvariantCulture);
            for (int digits = 7; text.Length > 8 && digits > 0; digits--)
            {
                text = value.ToString("G" + digits, CultureInfo.InvariantCulture);
            }
            return text;
        }

        private static double parse(string text)
        {
            return double.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
        }
    }
}
