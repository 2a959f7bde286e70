/*
 * A serializable patient record with nullable demographic, measurement and insurance fields. It
 * computes BMI from weight and height and builds request ID strings.
 */
using System;

namespace PatientSafety {
    [System.Serializable]
    public class Patient {
        public int?      IdPatient { get; set; }
        public string    NameFirst { get; set; }
        public string    NameMiddle { get; set; }
        public string    NameLast { get; set; }
        public int?      HeightInches { get; set; }
        public int?      WeightLb { get; set; }
        public double?   NeckInches { get; set; }
        public string    Gender { get; set; }
        public DateTime? BirthDate { get; set; }
        public bool?     Release { get; set; }
        public string    TestCondition { get; set; }
        public string    Phone { get; set; }
        public string    MaritalStatus { get; set; }
        public string    Address1 { get; set; }
        public string    Address2 { get; set; }
        public string    City { get; set; }
        public string    State { get; set; }
        public string    PostalCode { get; set; }
        public string    MedicareId { get; set; }
        public string    InsurancePriGroupId { get; set; }
        public string    InsurancePriPatientId { get; set; }
        public string    InsurancePriDescription { get; set; }
        public string    InsuranceSecGroupId { get; set; }
        public string    InsuranceSecPatientId { get; set; }
        public string    InsuranceSecDescription { get; set; }
        public string    RequestNumber { get; set; }
        public string    Email { get; set;}


        /// <summary>
        /// Uses the imperial formula 703 × lb / in². For example, 180 lb and 70 in give 703 × 180 /
        /// 4900 ≈ 25.82. It returns 0 when either value is missing.
        /// </summary>
        public double BMI {
            get {
                if (WeightLb.HasValue && HeightInches.HasValue) {
                    return 703 * ((double)WeightLb / Math.Pow((double)HeightInches, 2));
                }

                return 0.00;
            }
        }

        /// <summary>
        /// For id "17" and orgID 3, the result is "PSO-3-REQ-17".
        /// </summary>
        public static string GetRequestID(string id, int orgID) {
            return "PSO-" + orgID + "-REQ-" + id;
        }
    }
}
