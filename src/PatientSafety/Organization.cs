/*
 * An organization record with contact and address fields. Its id and parent id are nullable, so
 * either may be unset.
 */
using System;

namespace PatientSafety {
    public class Organization {
        public int?      IdOrganization { get; set; }
        /// <summary>
        /// A free string rather than an enum, so any text is accepted.
        /// </summary>
        public string    Type { get; set; }
        public string    Name { get; set; }
        public string    Npi { get; set; }
        public string    Email { get; set; }
        public string    Phone { get; set; }
        public string    Fax { get; set; }
        public string    Address1 { get; set; }
        public string    Address2 { get; set; }
        public string    City { get; set; }
        public string    State { get; set; }
        public string    Country { get; set; }
        public string    PostalCode { get; set; }
        /// <summary>
        /// Nullable, so an organization can exist without a parent.
        /// </summary>
        public int?      IdParentOrganization { get; set; }
    }
}
