/*
 * Holds the user settings that Global serializes to XML, encrypts and stores in the local config
 * file, then reads back on start. The field initializers give a fresh install its values:
 * credentials set to the not-detected marker, DME mode, launching the wizard at once, a study
 * window of 2 to 24 hours and a gap of 200 minutes between recordings. Fields without an
 * initializer start as null, false or zero.
 */
namespace SolroTia
{
    public class AppConfiguration
    {
        /// <summary>
        /// XmlSerializer skips static fields, so these three mode names never reach the settings
        /// file; only the instance fields below are saved and loaded.
        /// </summary>
        public static string RESEARCHER = PatientConnectionResources.RESEARCHER;
        public static string IDTF = PatientConnectionResources.IDTF;
        public static string DME = PatientConnectionResources.DME;

        public string Login = PatientConnectionResources.NOTDETECTED;
        public string Password = PatientConnectionResources.NOTDETECTED;

        public bool LaunchWizardImmediately = true;

        public string Mode = PatientConnectionResources.DME;

        public string DefaultIDTF;
        public string DefaultIDTF_NPI = string.Empty;
        public string DefaultIDTF_City;
        public string DefaultIDTF_Email;
        public string DefaultIDTF_Phone;
        public string DefaultIDTFStateCode = string.Empty;

        public string DefaultPhysicianReferring;
        public string DefaultPhysicianReferring_NPI = string.Empty;
        public string DefaultPhysicianReferring_Phone = string.Empty;
        public string DefaultPhysicianReferring_Email = string.Empty;
        public string DefaultPhysicianReferring_City = string.Empty;
        public string DefaultPhysicianReferringStateCode = string.Empty;

        public string DefaultPhysicianInterpretting;
        public string DefaultPhysicianInterpretting_NPI = string.Empty;
        public string DefaultPhysicianInterpretting_Phone = string.Empty;
        public string DefaultPhysicianInterpretting_Email = string.Empty;
        public string DefaultPhysicianInterpretting_City = string.Empty;
        public string DefaultPhysicianInterprettingStateCode = string.Empty;

        public bool RemoveFilesImmediately;

        /// <summary>
        /// Zero means no organization has been chosen. Global.InitializeOrganization fills it from
        /// the server only while it is below 1.
        /// </summary>
        public int DefaultOrganization_ID;

        public int STUDY_MIN_HR_DURATION = 2;
        public int STUDY_MAX_HR_DURATION = 24;

        public int STUDY_MAX_MINUTES_BETWEEN_RECORDINGS = 200;


        public int UpdateState;
    }
}
