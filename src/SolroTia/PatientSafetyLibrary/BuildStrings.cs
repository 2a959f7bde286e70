namespace PatientSafetyLibrary
{
    /// <summary>The texts of the password recovery, and its endpoint on the report service.</summary>
    public static class BuildStrings
    {
        public const string CONNECTION_CENTER_FORGOTEN_PASSWORD_EMAIL_SUCCESS = "An e-mail to reset your password has been sent.";
        public const string CONNECTION_CENTER_INVALID_EMAIL = "This e-mail address is not valid.";
        public const string CONNECTION_CENTER_PASSWORD_RECOVERY = "Password Recovery";
        public const string CONNECTION_CENTER_WRONG_FORGOTEN_PASSWORD_QUESTION = "Enter the e-mail address of your account:";
        public const string CONNECTION_CENTER_WRONG_FORGOTEN_PASSWORD_SERVICE_UNAVAILABLE = "The password service is not available. Please try again later.";
        public const string ERROR = "Error";
        public const string INFO_RESETPASSWORD_ENDPOINT = "api/AccountCredentials/ResetPassword";
        public const string MERGE_ERROR = "The request failed: ";
        public const string UI_UC_REGISTRATION_INTERNET_NOT_AVAILABLE = "No connection to the service is available.";
    }
}
