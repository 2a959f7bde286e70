namespace SolroTia.UI
{
    /// <summary>The wizard's messages and captions in the language in use.</summary>
    public class Language
    {
        public static readonly Language CurrentLanguage = new Language();

        public string AppPropertyInitilizationError { get; } = "The settings file could not be read. Open Settings and save your login again.";
        public string ApplicationName { get; } = "SolroTia Connection Center";
        public string CannotDoOperationSinceDeviceIsNotConnected { get; } = "This cannot be done because no device is connected.";
        public string CommentMessageCharecter { get; } = "The character | is not allowed.";
        public string EDFBrowseFilter { get; } = "EDF files (*.edf)|*.edf|All files (*.*)|*.*";
        public string EDFBrowseTitle { get; } = "Select the EDF file to import";
        public string IntegerTypeKeepStudyIn { get; } = "The gap between recordings must be a whole number of minutes.";
        public string IntegerTypeMaxHRDuration { get; } = "The maximum study length must be a whole number of hours.";
        public string IntegerTypeMinHRDuration { get; } = "The minimum study length must be a whole number of hours.";
        public string NA { get; } = "N/A";
        public string NoStudiesSelectedError { get; } = "Select at least one sleep study to download.";
        public string OperatorAuthenticationFails { get; } = "Login failed. Check your login and password in Settings.";
        public string OperatorAuthenticationRequestError { get; } = "No connection to the service: the login cannot be checked.";
        public string PatientDemographicValidation { get; } = "Enter the patient's first name, last name and birth date.";
        public string Pipe { get; } = "|";
        public string RequiredField { get; } = "Required";
        public string SingleSpace { get; } = " ";
    }
}
