using System;
using System.Configuration;
using System.IO;

namespace SolroTia
{
    /// <summary>
    /// The program's texts, file names and settings keys. Values built from the machine's folders
    /// or the configuration are read once, when the class is first used.
    /// </summary>
    public static class PatientConnectionResources
    {
        public const string APPNAME = "SolroTia Connection Center";
        public const string BACKUP_DATE_FORMAT = "yyyyMMdd_HHmmss";
        public const string BACKUP_FOLDER_NAME = "Backup_{0}.zip";
        public const string CLASSEND = "</c>";
        public const string CLASSSTART = "<c>";
        public const string COLON = ": ";
        public const string DEV = "-dev";
        public const string DME = "DME";
        public const string EXCEPTIONRESULT = "Exception: ";
        public const string EXTENSION_EDF = ".edf";
        public const string EXTENSION_SLEEP_TRANSACTION_DATA = ".xml";
        public const string IDTF = "IDTF";
        public const string INITIALIZING_APP_CENTER = "Starting the Connection Center";
        public const string LOCAL = "Local";
        public const string LOCALRDP = "LocalRDP";
        public const string LOCAL_CONFIG_FILENAME = "settings.dat";
        public const string LOG_APP_FLAG = "===== Connection Center session =====";
        public const string LOG_FILENAME = "ConnectionCenter.log";
        public const string LOG_HISTORY_FILENAME = "ConnectionCenterHistory.log";
        public const string NEW_ENTRY_FORMAT = "yyyy-MM-dd HH:mm:ss";
        public const string NOTDETECTED = "Not Detected";
        public const string NOTIFICATION_EMAIL_BODY_PREFIX = "Your confirmation code is ";
        public const string NOTIFICATION_EMAIL_BODY_SUFFIX = ".";
        public const string NOTIFYGENERALERROR = "An unexpected error occurred and the Connection Center will close. Please start it again.";
        public const string PROCESS_NAME = "SolroTia";
        public const string RESEARCHER = "Researcher";
        public const string SHUTINGDOWNAPPCENTER = "Closing the Connection Center";
        public const string SLEEP_AIR_REMOTE_DESKTOP = "SleepAirRDP";
        public const string STACKTRACE = "Stack trace: ";
        public const string STARTITEM = "StartItem";
        public const string TripleDESIV = "7eWvDE9Adqw=";
        public const string TripleDESKey = "m6tRZsJj/Zpeb83N4bDRQ9P1MiaYCqDa";
        public const string WEBSERVICEREPORTINGERROR = "An error occurred and could not be reported to the service. The Connection Center will close.";

        /// <summary>The program's folder under the user's local application data.</summary>
        public static readonly string PATIENTCONNECTION_BACKSLASH = Path.DirectorySeparatorChar + "PatientConnection" + Path.DirectorySeparatorChar;
        public static readonly string TEMPINSTALLPATH = PATIENTCONNECTION_BACKSLASH + "TempInstall" + Path.DirectorySeparatorChar;

        /// <summary>
        /// Where the reports are shown for each kind of installation: the program's data folder.
        /// </summary>
        public static readonly string MAC_CONFIGURATION_FILES = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + PATIENTCONNECTION_BACKSLASH;
        public static readonly string WINDOWS_SERVER_CONFIGURATION_FILES = MAC_CONFIGURATION_FILES;
        public static readonly string WINDOWS_SERVER_REMOTE_DESKTOP_CONFIGURATION_FILES = MAC_CONFIGURATION_FILES;
        public static readonly string SLEEP_AIR_CONFIGURATION_REMOTE_DESKTOP_FILES = MAC_CONFIGURATION_FILES;

        /// <summary>
        /// The host whose name must resolve for the service to be reachable: the report
        /// service's own, from the configuration.
        /// </summary>
        public static readonly string RISSTER_INTERNET_TEST_URL = new Uri(ConfigurationManager.AppSettings["ReportManagerApiBaseAddress"]).Host;
    }
}
