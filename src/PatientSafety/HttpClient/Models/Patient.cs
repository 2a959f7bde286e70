/*
 * Patient record exchanged with the HTTP API. It carries the organization id, demographics,
 * contact details, the Medicare id and primary and secondary insurance data. Value fields are
 * nullable, so values absent from the JSON stay null.
 */
using System;

namespace PatientSafety.HttpClient.Models
{
    public class Patient : IId
    {
        public int? id { get; set; }

        public int? organizationId;
        public string firstName;
        public string middleName;
        public string lastName;
        public int? height;
        public int? weight;
        public double? neck;
        public string gender;
        public DateTime? birthDate;
        public string testCondition;
        public string email;
        public string phone;
        public string maritalStatus;
        public string medicareId;
        public string insurancePriGroupId;
        public string insurancePriPatientId;
        public string insurancePriDescription;
        public string insuranceSecGroupId;
        public string insuranceSecPatientId;
        public string insuranceSecDescription;
        public string requestNumber;

        /// <summary>
        /// Lets Json.NET create an empty record and then fill its fields from the response body.
        /// </summary>
        public Patient() { }

        /// <summary>
        /// Copies the app's patient into API form, with organizationId supplied by the caller, and
        /// leaves id null. Measurements are copied without conversion, so height holds
        /// HeightInches, weight holds WeightLb and neck holds NeckInches. Address lines are not
        /// copied here; the Address constructor takes them from the same patient.
        /// </summary>
        public Patient(int? organizationId, PatientSafety.Patient patient)
        {
            this.organizationId = organizationId;
            this.firstName = patient.NameFirst;
            this.middleName = patient.NameMiddle;
            this.lastName = patient.NameLast;
            this.height = patient.HeightInches;
            this.weight = patient.WeightLb;
            this.neck = patient.NeckInches;
            this.gender = patient.Gender;
            this.birthDate = patient.BirthDate;
            this.testCondition = patient.TestCondition;
            this.email = patient.Email;
            this.phone = patient.Phone;
            this.maritalStatus = patient.MaritalStatus;
            this.medicareId = patient.MedicareId;
            this.insurancePriGroupId = patient.InsurancePriGroupId;
            this.insurancePriPatientId = patient.InsurancePriPatientId;
            this.insurancePriDescription = patient.InsurancePriDescription;
            this.insuranceSecGroupId = patient.InsuranceSecGroupId;
            this.insuranceSecPatientId = patient.InsuranceSecPatientId;
            this.insuranceSecDescription = patient.InsuranceSecDescription;
            this.requestNumber = patient.RequestNumber;
        }
    }
}
