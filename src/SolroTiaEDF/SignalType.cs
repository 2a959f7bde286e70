/*
 * Names kinds of recorded signal, each fixed to an explicit integer code that casts to and from
 * int preserve.
 */
namespace SolroTia.EDF
{
    public enum SignalType : int
    {
        /// <summary>
        /// Codes start at 1 and skip 3; Undefined sits at 14, among the other kinds.
        /// </summary>
        SPO2 = 1, OximetryArtifact = 2, Pulse = 4, EKG = 5, Pleth = 6, Actigraphy = 7,
        Position = 8, Chest = 9, Abdomen = 10, Airflow = 11, Snore = 12, IPAP = 13, Undefined = 14,
        PFlow = 15, ECG = 16, EOG = 17, EPAP = 18, CPAPFlow = 19,
        CAN1 = 20, PatPress = 21, LEGR = 22, Sleep = 23, Erect = 24
    }
}
