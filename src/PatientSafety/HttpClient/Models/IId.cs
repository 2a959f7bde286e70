/*
 * Lets generic code read or set any record's id; PostOrPut casts rows to it.
 */
namespace PatientSafety.HttpClient.Models
{
    public interface IId
    {
        int? id { get; set; }
    }
}
