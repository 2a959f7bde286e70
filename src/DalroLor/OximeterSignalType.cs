using System;

namespace DalroLor
{
    /// <summary>
    /// Enumerator of all different type of signals this program should recognize
    /// </summary>
    public enum OximeterSignalType
    {
        /// <summary>
        /// Saturation of Blood vs Haemoglobin
        /// </summary>
        SPO2 = 1,
        /// <summary>
        /// Flags were artifacts are in our data potentially
        /// </summary>
        OximetryArtifact = 2,
        /// <summary>
        /// Frequency of Heart by beats per minute
        /// </summary>
        Pulse = 4,
        /// <summary>
        /// EKG signal
        /// </summary>
        EKG = 5,
        /// <summary>
        /// Plethysmograph signal, raw oximetric data, representitive of the amout of light recieved and IR could be theoretically interpreted as a type of air flow measurement
        /// </summary>
        Pleth = 6,
        /// <summary>
        /// Represents signal of movement when something moves around the unit
        /// </summary>
        Actigraphy = 7,
        /// <summary>
        /// Represents positional data of the patient's body via the oximeter unit.
        /// </summary>
        Position = 8,
        /// <summary>
        /// Chest respiration signal.
        /// </summary>
        Chest = 9,
        /// <summary>
        /// Abdomen respiration signal.
        /// </summary>
        Abdomen = 10,
        /// <summary>
        /// Flow of air.  Metric used to represent respiration.
        /// </summary>
        Airflow = 11,
        /// <summary>
        /// Snore signal.
        /// </summary>
        Snore = 12,
        /// <summary>
        /// PAP signal.
        /// </summary>
        PAP = 13,
        /// <summary>
        /// Undefined signal
        /// </summary>
        Undefined = 14
    }
}
