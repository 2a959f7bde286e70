/*
 * A serializable user account and contact record. Every property except LastLoginDate is virtual,
 * so a subclass such as Physician can override it. Ids, registration state and dates are nullable,
 * so they can stay unset until known.
 */
using System;

namespace PatientSafety {
    [System.Serializable]
    public class User {
        public virtual string NPI { get; set; }
        public virtual string NameFirst { get; set; }
        public virtual string NameMiddle { get; set; }
        public virtual string NameLast { get; set; }
        public virtual string Designation { get; set; }
        public virtual string Email { get; set; }
        public virtual string Phone { get; set; }
        public virtual string Fax { get; set; }
        public virtual string Address1 { get; set; }
        public virtual string Address2 { get; set; }
        public virtual string City { get; set; }
        public virtual string State { get; set; }
        public virtual string Country { get; set; }
        public virtual string PostalCode { get; set; }
        public virtual string Username { get; set; }
        public virtual string Password { get; set; }
        public virtual int?  IdUser { get; set; }
        public virtual bool? IsRegisteredUser { get; set; }
        public virtual DateTime? DateCreated { get; set; }
        public virtual DateTime? DateRegistered { get; set; }
        /// <summary>
        /// Unlike the other members this property is not virtual, so subclasses cannot override it.
        /// </summary>
        public DateTime?     LastLoginDate { get; set; }
    }
}
