using System.Collections.Generic;

namespace SolroTia.EDF
{
    /// <summary>
    /// One data record: each signal's physical values for DurationOfDataRecordInSeconds, keyed by
    /// the signal's IndexNumberWithLabel.
    /// </summary>
    public class EDFDataRecord : Dictionary<string, List<float>>
    {
    }
}
