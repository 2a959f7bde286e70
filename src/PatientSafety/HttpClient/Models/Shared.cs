/*
 * Links a report to a user; GetPhysicians collects the userId values.
 */
namespace PatientSafety.HttpClient.Models
{
    public class Shared : IId
    {
        public int? id { get; set; }

        public int? reportId;
        public int? userId;
    }
}
