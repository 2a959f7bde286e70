/*
 * A data record for a facility with contact details, an NPI and an integer IdOrganization. It has
 * no behavior.
 */
namespace PatientSafety {
    public class IDTF {
        public int IdIdtf { get; set; }
        public string Name { get; set; }
        public string Phone { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string City { get; set; }
        public string State { get; set; }
        public string PostalCode { get; set; }
        public string Npi { get; set; }
        public int IdOrganization { get; set; }
        public string Email { get; set; }
    }
}
