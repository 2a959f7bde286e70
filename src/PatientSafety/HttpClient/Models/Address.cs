/*
 * Address record for the HTTP API. The second constructor copies the street lines, city, state and
 * postal code from a PatientSafety.Patient, and leaves id and country null.
 */
namespace PatientSafety.HttpClient.Models
{
    public class Address : IId
    {
        public int? id { get; set; }

        public string line1;
        public string line2;
        public string city;
        public string state;
        public string zip;
        public string country;

        public Address() { }

        public Address(PatientSafety.Patient patient)
        {
            this.line1 = patient.Address1;
            this.line2 = patient.Address2;
            this.city = patient.City;
            this.state = patient.State;
            this.zip = patient.PostalCode;
        }
    }
}
