using System;
using System.Collections.Generic;
using SolroTia.EDF;

namespace DalroLor
{
    /// <summary>
    /// Encapulates the meta data and methods to represent an Oximetry signal
    /// </summary>
    public class OximeterSignal
    {
        /// <summary>
        /// The type of signal this represents
        /// </summary>
        private OximeterSignalType _signalType;
        /// <summary>
        /// The rate these sample are collected
        /// </summary>
        private double _sampleRate;
        /// <summary>
        /// Sample data of this signal
        /// </summary>
        private List<float> _samples = new List<float>();

        /// <summary>
        /// For XmlSerializer, which saves a recording with its signals and loads it back.
        /// </summary>
        public OximeterSignal() { }

        /// <summary>
        /// Initializes a new instance of the <see cref="OximeterSignal"/> class.
        /// </summary>
        /// <param name="signalType">Type of the signal.</param>
        public OximeterSignal(OximeterSignalType signalType)
        {
            _signalType = signalType;
        }

        /// <summary>
        /// Gets or sets the type of the signal.
        /// </summary>
        /// <value>
        /// The type of the signal.
        /// </value>
        public OximeterSignalType SignalType
        {
            get { return _signalType; }
            set { _signalType = value; }
        }

        /// <summary>
        /// Gets or sets the sample rate.
        /// </summary>
        /// <value>
        /// The sample rate.
        /// </value>
        public double SampleRate
        {
            get { return _sampleRate; }
            set { _sampleRate = value; }
        }

        /// <summary>
        /// Gets the samples.
        /// </summary>
        /// <value>
        /// The samples.
        /// </value>
        public List<float> Samples
        {
            get { return _samples; }
        }

        /// <summary>
        /// Gets the ED f_ signal.
        /// </summary>
        /// <returns></returns>
        public EDFSignal GetEDFSignal()
        {
            // Uses the per-type digital range from DigMax and DigMin as the physical range too, so
            // types other than OximetryArtifact, SPO2, Pulse and Pleth throw NotSupportedException
            // here.
            return GetEDFSignal(this.DigMax, this.DigMin);
        }

        /// <summary>
        /// Gets the ED f_ signal.
        /// </summary>
        /// <param name="digital_max">The digital_max.</param>
        /// <param name="digital_min">The digital_min.</param>
        /// <param name="physical_max">The physical_max.</param>
        /// <param name="physical_min">The physical_min.</param>
        /// <returns></returns>
        public EDFSignal GetEDFSignal(float digital_max, float digital_min, float physical_max, float physical_min)
        {
            // Label and LabelType both take the enum member name, and Key is a new Guid on every
            // call, so two calls for the same signal never give equal keys.
            return new EDFSignal()
            {
                DigitalMaximum = digital_max,
                DigitalMinimum = digital_min,
                LabelType = Enum.GetName(typeof(OximeterSignalType), this.SignalType),
                Label = Enum.GetName(typeof(OximeterSignalType), this.SignalType),
                PhysicalMinimum = physical_min,
                PhysicalMaximum = physical_max,
                NumberOfSamplesPerDataRecord = int.Parse(Math.Round(this.SampleRate, 0).ToString()),
                Key = Guid.NewGuid()
            };
        }

        /// <summary>
        /// Gets the ED f_ signal.
        /// </summary>
        /// <param name="digital_max">The digital_max.</param>
        /// <param name="digital_min">The digital_min.</param>
        /// <returns></returns>
        public EDFSignal GetEDFSignal(float digital_max, float digital_min)
        {
            // With no physical range given, the physical range is set equal to the digital range,
            // so stored values map one-to-one onto physical units.
            return GetEDFSignal(digital_max, digital_min, digital_max, digital_min);
        }

        /// <summary>
        /// Gets the Dig max 
        /// </summary>
        public float DigMax
        {
            get 
            {
                // Each supported type needs a matching branch here and in DigMin; a type present
                // in one but not the other would throw from only one of the two getters.
                if (this.SignalType == OximeterSignalType.OximetryArtifact)
                {
                    return 10;
                }
                else if (this.SignalType == OximeterSignalType.SPO2)
                {
                    return 100;
                }
                else if (this.SignalType == OximeterSignalType.Pulse)
                {
                    return 300;
                }
                else if (this.SignalType == OximeterSignalType.Pleth)
                {
                    // Pleth takes the full signed 16-bit range, 32767 down to -32768.
                    return short.MaxValue;
                }
                else
                {
                    throw new NotSupportedException("OximeterSignal DigMax Type Not Defined");
                }
            }
        }

        /// <summary>
        /// Gets the dig min
        /// </summary>
        public float DigMin
        {
            get 
            {
                if (this.SignalType == OximeterSignalType.OximetryArtifact)
                {
                    return -10;
                }
                else if(this.SignalType == OximeterSignalType.SPO2)
                {
                    return 0;
                }
                else if (this.SignalType == OximeterSignalType.Pulse)
                {
                    return 0;
                }
                else if (this.SignalType == OximeterSignalType.Pleth)
                {
                    return short.MinValue;
                }
                else
                {
                    throw new NotSupportedException("OximeterSignal DigMin Type Not Defined");
                }
            }
        }
    }
}
