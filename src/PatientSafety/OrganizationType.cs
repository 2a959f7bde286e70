/*
 * Organization type names held as static string fields. All are display text with spaces, except
 * HME_DME.
 */
namespace PatientSafety {
    public class OrganizationType {
        public static string Hospital = "Hospital";
        public static string PhysicianPractice = "Physician Practice";
        public static string IndividualPhysician = "Individual Physician";
        public static string SleepLab = "Sleep Lab";
        public static string DentalPractice = "Dental Practice";
        public static string HME_DME = "HME_DME";
    }
}
