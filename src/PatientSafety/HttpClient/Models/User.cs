/*
 * User record exchanged with the HTTP API, with a two-way mapping to the app's Physician type. The
 * constructor copies names, NPI, phone and email from a Physician. PatientSafetyPhysician copies
 * back more fields, including the id, active flag, credentials, fax and creation time.
 */
using System;

namespace PatientSafety.HttpClient.Models
{
    public class User : IId
    {
        public int? id { get; set; }

        public bool? active;
        public string username;
        public string password;
        public string firstName;
        public string middleName;
        public string lastName;
        public string npi;
        public string phone;
        public string email;
        public string fax;
        public DateTime? createdAt;
        public DateTime? updatedAt;

        public User() { }

        /// <summary>
        /// Leaves id, active, username, password, fax and both timestamps null, so only the name
        /// and contact fields are carried.
        /// </summary>
        public User(Physician physician)
        {
            this.firstName = physician.NameFirst;
            this.middleName = physician.NameMiddle;
            this.lastName = physician.NameLast;
            this.npi = physician.NPI;
            this.phone = physician.Phone;
            this.email = physician.Email;
        }

        public Physician PatientSafetyPhysician()
        {
            // active becomes IsRegisteredUser and createdAt becomes DateCreated; updatedAt is not
            // carried over.
            return new Physician()
            {
                IdUser = this.id,
                IsRegisteredUser = this.active,
                Username = this.username,
                Password = this.password,
                NameFirst = this.firstName,
                NameMiddle = this.middleName,
                NameLast = this.lastName,
                NPI = this.npi,
                Phone = this.phone,
                Email = this.email,
                Fax = this.fax,
                DateCreated = this.createdAt
            };
        }
    }
}
