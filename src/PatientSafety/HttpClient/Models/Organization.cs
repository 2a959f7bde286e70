/*
 * Organization record exchanged with the HTTP API. Each value field is nullable, so a field absent
 * from the JSON stays null instead of becoming zero or false.
 */
using System;

namespace PatientSafety.HttpClient.Models
{
    public class Organization : IId
    {
        public int? id { get; set; }

        public string name;
        public string email;
        public string phone;
        public string fax;
        public string npi;
        public string customerId;
        public bool? warned;
        public DateTime? warnedAt;
        public bool? locked;
        public DateTime? createdAt;
        public DateTime? updatedAt;
    }
}
