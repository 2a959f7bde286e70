/*
 * Extends User with a physician id and flags for fax and email delivery.
 */
namespace PatientSafety {
    [System.Serializable]
    public class Physician : User {
        public int IdPhysicianUser { get; set; }
        public bool SendFax { get; set; }
        public bool SendEmail { get; set; }
    }
}
