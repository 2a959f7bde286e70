/*
 * Links a patient to an address, with a type, description and primary flag. The Types enum gives
 * Billing 1 and Shipping 2. The constructor sets only addressId.
 */
namespace PatientSafety.HttpClient.Models
{
    public enum Types
    {
        Billing = 1,
        Shipping = 2,
    }

    public class PatientAddress : IId
    {
        public int? id { get; set; }

        public int? patientId;
        public int? addressId;
        public int? typeId;
        public string description;
        public bool? primary;

        public PatientAddress() { }

        public PatientAddress(int? addressId)
        {
            this.addressId = addressId;
        }
    }
}
