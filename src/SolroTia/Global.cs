/*
 * Holds the app-wide state and helpers that the forms share. This covers web-service proxies
 * created on first use, the settings object, the current oximeter and case, and flags for login,
 * download and upload. Settings and case files are serialized to XML, encrypted with TripleDES
 * under a fixed key and IV, and stored as Base64 text in the local data folder; EncryptToFile
 * writes that format and GetSerializedObject reads it back. AppConfig loads the settings on its
 * first read, and setting it to null makes the next read load them from disk again. The other
 * helpers build patient identifiers, look up default physicians through the service, check DNS
 * reachability and licence signatures, and list stored cases for the patient combo.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using System.Xml;
using System.Security.Cryptography;
using System.Text;
using PatientSafety;
using Ionic.Zip;
using System.Collections.Generic;
using SolroTia;
using System.Windows.Forms;
using System.Reflection;
using SolroTia.UI;
using System.Web.Services.Protocols;
using System.Net;
using System.Configuration;
using System.Diagnostics;



namespace SolroTia
{

    internal sealed class Global
    {
        /// <summary>
        /// Callers append file names straight onto AppDataPath, for example "license.key", so they
        /// rely on this suffix ending in a path separator.
        /// </summary>
        public static string AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + PatientConnectionResources.PATIENTCONNECTION_BACKSLASH;
        public static string TempInstallPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + PatientConnectionResources.TEMPINSTALLPATH;
        public static ucMain Main { get; set; }

        public static string studyedffilepath { get; set; }
        public static SleepTransactionData SleepTransactionData { get; set; }

        public static bool IsUserAuthenticated;
        public static bool IsDeviceDownloading;
        public static bool IsUploading;
        public static bool DeviceConnected;
        public static bool DeviceSetup;

        public static bool DevMode;

        private static PatientSafety_Services.PatientSafety.Service webServices;
        private static PatientSafety_Services.AppUpdater.AppUpdaterService updateService;

        private static AppConfiguration config;
        /// <summary>
        /// Loads the settings from the encrypted file on first read. Assigning null clears the
        /// cache, so the next read goes back to disk.
        /// </summary>
        public static AppConfiguration AppConfig
        {
            get
            {
                if (config == null)
                {
                    config = InitializeConfiguration();
                }
                return config;
            }
            set
            {
                config = value;
            }
        }

        private static DalroLor.IOximeter oximeter;
        public static DalroLor.IOximeter CurrentOximeter
        {
            get
            {
                return oximeter;
            }
            set
            {
                oximeter = value;
            }
        }


        /// <summary>
        /// Gives the current case an empty object before any code reads it, so the wizard can fill
        /// fields without a null check.
        /// </summary>
        static Global()
        {
            Global.SleepTransactionData = new SleepTransactionData();
        }

        /// <summary>
        /// Runs only while no organization is set, meaning an ID below 1. The first organization
        /// the server returns for the stored login becomes the default and is saved at once. An
        /// empty list leaves the ID at zero, so the next call asks the server again.
        /// </summary>
        public static void InitializeOrganization()
        {
            if (AppConfig.DefaultOrganization_ID < 1)
            {
                List<global::PatientSafety.HttpClient.Models.Organization> orgs = PatientSafety.HttpClient.ReportManagerHttpClientWrapper.Get<global::PatientSafety.HttpClient.Models.Organization>(AppConfig.Login, AppConfig.Password, "Organization");

                if (orgs.Count > 0)
                {
                    AppConfig.DefaultOrganization_ID = orgs[0].id.Value;
                    SaveAppConfiguration(AppConfig);
                }
            }
        }

        public static void PerformMigrationIfNecessary()
        {
            // Reads the file directly rather than through AppConfig, so the credentials carried
            // over are the ones on disk.
            var currentConfig = InitializeConfiguration();
            var migrationCompletedFile = Path.Combine(AppDataPath, "000_migration_completed");
            var version = ProductVersion().Split(new char[] { '.' });
            var major = int.Parse(version[0]);
            var minor = int.Parse(version[1]);

            if (major > 1 || (major == 1 && minor > 2))
            {
                if (!File.Exists(migrationCompletedFile))
                {
                    SaveAppConfiguration(new AppConfiguration
                    {
                        Login = currentConfig.Login,
                        Password = currentConfig.Password
                    });
                    // Close releases the handle that File.Create returns. The empty file only
                    // records that the migration ran.
                    File.Create(migrationCompletedFile).Close();
                    BackupPatientConnectionFilesToZip();
                    DeletePatientConnectionFilesExceptThoseOverwrittenByNewInstall();
                }
            }
            else
            {
                if (File.Exists(migrationCompletedFile))
                {
                    SaveAppConfiguration(new AppConfiguration
                    {
                        Login = currentConfig.Login,
                        Password = currentConfig.Password
                    });
                    File.Delete(migrationCompletedFile);
                    BackupPatientConnectionFilesToZip();
                    DeletePatientConnectionFilesExceptThoseOverwrittenByNewInstall();
                }
            }

            // Drops the cached settings, so the next AppConfig read loads the file that may just
            // have been rewritten.
            Global.AppConfig = null;
        }



        private static void BackupPatientConnectionFilesToZip()
        {
            // The archive name embeds the current time in the resource format, so backups taken at
            // different times get different names. The same name is used as the folder inside the
            // zip and as the zip file saved in the data folder.
            string archiveDirectoryName = string.Format(PatientConnectionResources.BACKUP_FOLDER_NAME, DateTime.Now.ToString(PatientConnectionResources.BACKUP_DATE_FORMAT));
            string archiveFileName = Path.Combine(Global.AppDataPath, archiveDirectoryName);

            using (ZipFile z = new ZipFile())
            {
                z.AddDirectory(Global.AppDataPath, archiveDirectoryName);
                z.Save(archiveFileName);
            }


        }


        private static void DeletePatientConnectionFilesExceptThoseOverwrittenByNewInstall()
        {
            // Only top-level files ending in the case-data or EDF extension are removed; other
            // files and all subfolders are left in place.
            var filesToDelete = Directory.EnumerateFiles(Global.AppDataPath, "*", SearchOption.TopDirectoryOnly).Where(x => x.EndsWith(PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA) || x.EndsWith(PatientConnectionResources.EXTENSION_EDF));
            foreach (var fileToDelete in filesToDelete)
            {
                File.Delete(fileToDelete);
            }
        }



        /// <summary>
        /// Decrypts the settings file. A missing or undecryptable file yields null, and a fresh
        /// default file is written in its place. On the first load in the process, while the cache
        /// is still null, a gap below 200 minutes is raised to 200 and saved. The result also goes
        /// into the cache through the AppConfig setter.
        /// </summary>
        public static AppConfiguration InitializeConfiguration()
        {
            var appDataDirInfo = new DirectoryInfo(Global.AppDataPath);

            if (!appDataDirInfo.Exists)
            {
                appDataDirInfo.Create();
            }

            var configXml = GetSerializedObject(AppDataPath + PatientConnectionResources.LOCAL_CONFIG_FILENAME);

            // A file that decrypts but is not valid settings XML makes XmlSerializer throw
            // InvalidOperationException, which reaches the caller; UserSettingsAvailable catches
            // it.
            if (configXml != null)
            {

                var wasNull = config == null;
                AppConfig = (AppConfiguration)DeserializeObject(configXml, typeof(AppConfiguration));
                if (wasNull && AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS < 200)
                {
                    AppConfig.STUDY_MAX_MINUTES_BETWEEN_RECORDINGS = 200;
                    SaveAppConfiguration(AppConfig);
                }

            }
            else
            {
                Global.AppConfig = new AppConfiguration();
                SaveAppConfiguration(Global.AppConfig);
            }

            return Global.AppConfig;
        }

        public static PatientSafety_Services.PatientSafety.Service WebServices
        {
            get
            {
                if (webServices == null)
                {
                    webServices = new PatientSafety_Services.PatientSafety.Service();
                }

                return webServices;
            }
        }

        public static PatientSafety_Services.AppUpdater.AppUpdaterService UpdateService
        {
            get
            {
                if (updateService == null)
                {
                    updateService = new PatientSafety_Services.AppUpdater.AppUpdaterService();
                }

                return updateService;
            }
        }


        /// <summary>
        /// Overwrites the whole settings file, in the same encrypted format that
        /// GetSerializedObject reads.
        /// </summary>
        public static void SaveAppConfiguration(AppConfiguration config)
        {
            EncryptToFile(Global.AppDataPath + PatientConnectionResources.LOCAL_CONFIG_FILENAME, SerializeObject(config));
        }



        /// <summary>
        /// Returns null for null input, so a missing or undecryptable file passes through as null.
        /// Clearing XmlResolver stops the reader from fetching external resources named in the XML.
        /// </summary>
        public static object DeserializeObject(string xml, Type toType)
        {
            if (xml == null)
            {
                return null;
            }

            StringReader sr = new StringReader(xml);
            XmlSerializer ser = new XmlSerializer(toType);
            XmlTextReader xtr = new XmlTextReader(sr);
            xtr.XmlResolver = null;

            object itemOut = ser.Deserialize(xtr);
            xtr.Close();
            sr.Close();
            return itemOut;
        }

        public static string SerializeObject(object o)
        {
            StringWriter sw = new StringWriter();
            XmlSerializer xmlS = new XmlSerializer(o.GetType());
            xmlS.Serialize(sw, o);
            String returnValue = sw.ToString();
            sw.Close();
            return returnValue;
        }

        /// <summary>
        /// Hashes the UTF-16 bytes of the text, not UTF-8 bytes, and returns the 20-byte digest as
        /// 28 Base64 characters.
        /// </summary>
        public static string GetSHA1Hash(string txt)
        {
            UnicodeEncoding UE = new UnicodeEncoding();
            SHA1Managed sha = new SHA1Managed();
            byte[] EncryptedSHA = sha.ComputeHash(UE.GetBytes(txt));
            return System.Convert.ToBase64String(EncryptedSHA);
        }

        /// <summary>
        /// Returns the text between the two resource markers in the SOAP message. The start is
        /// three characters past the first marker's index, and the end is one character before the
        /// second marker. With the markers at 10 and 20 this is Substring(13, 6). If the second
        /// marker is missing, the end becomes -2, the length is negative and Substring throws.
        /// </summary>
        public static string getClassCode(SoapException soapException)
        {
            int classstart = soapException.Message.IndexOf(PatientConnectionResources.CLASSSTART) + 3;

            int classend = soapException.Message.IndexOf(PatientConnectionResources.CLASSEND) - 1;

            return soapException.Message.Substring(classstart, classend - classstart);
        }
        



        /// <summary>
        /// Writes the case as two files side by side: the EDF bytes raw under the EDF extension,
        /// and everything else encrypted under the case-data extension. EDFBytes is cleared before
        /// serializing so the recording is not stored twice, then put back on the caller's object.
        /// </summary>
        public static void WriteToDisk(string destpath, SleepTransactionData data)
        {
            if (data.EDFBytes != null)
            {
                // write out the edf (we will look for this later)
                destpath = Path.ChangeExtension(destpath, PatientConnectionResources.EXTENSION_EDF);
                File.WriteAllBytes(destpath, data.EDFBytes);
            }

            byte[] dataBytes = data.EDFBytes;
            data.EDFBytes = null;

            // write the data-only version
            destpath = Path.ChangeExtension(destpath, PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA);
            EncryptToFile(destpath, SerializeObject(data));

            data.EDFBytes = dataBytes;
        }



        /// <summary>
        /// Decrypt a string that has been encrypted with EncryptToFile   
        /// The IV must match that with which the data has been encrypted.
        /// </summary>
        /// <param name="filePath">The filename of the file containing a base-64 encoded string of the file data  encrypted using TripleDES </param>
        public static string GetSerializedObject(string filePath)
        {
            string sDecrypted;

            // The key and IV come from fixed resource values and must match those in
            // EncryptToFile, or decryption fails and null is returned.
            TripleDESCryptoServiceProvider DES = new TripleDESCryptoServiceProvider();
            UTF8Encoding utf8 = new UTF8Encoding();

            // Set the secret key for the tripleDES algorithm
            DES.Key = Convert.FromBase64String(PatientConnectionResources.TripleDESKey);
            // Initialization vector for the TripleDES algorithm
            DES.IV = Convert.FromBase64String(PatientConnectionResources.TripleDESIV);
            DES.Padding = PaddingMode.PKCS7;


            // Any failure here, such as a missing file, bad Base64 or wrong padding, is written to
            // the console and returns null; InitializeConfiguration treats that as no settings
            // file.
            try
            {
                // open the file same as in the read function
                FileStream fs = new FileStream(filePath, FileMode.Open);
                StreamReader sr = new StreamReader(fs);

                string sEncrypted = sr.ReadToEnd(); // read the Base-64 encoded string from the file
                sr.Close();
                fs.Close();

                byte[] inputByte;
                // Create a decryptor to perform the stream transform.
                ICryptoTransform desdecrypt = DES.CreateDecryptor();

                inputByte = Convert.FromBase64String(sEncrypted); // convert the base-64 to a byte array

                inputByte = desdecrypt.TransformFinalBlock(inputByte, 0, inputByte.GetLength(0)); // descrypt the array
                // The decrypted text still ends with any NUL characters that EncryptToFile
                // appended.
                sDecrypted = utf8.GetString(inputByte);// turn the decrypted byte array into a UTF-8 string

            }
            catch (Exception e)
            {
                System.Console.Write(e.Message);
                DES.Clear();
                return null;
            }

            DES.Clear();
            return sDecrypted; // pass back the decrypted string
        }


        /// <summary>
        /// Encrypt a string, write the output to a file
        /// The IV must match that with which the data be decrypted.
        /// </summary>
        public static void EncryptToFile(string filePath, string unencryptedData)
        {

            int iExtraChars;
            byte[] encoded;
            string sEncoded;

            TripleDESCryptoServiceProvider DES = new TripleDESCryptoServiceProvider();
            UTF8Encoding utf8 = new UTF8Encoding();

            DES.Key = Convert.FromBase64String(PatientConnectionResources.TripleDESKey);
            DES.IV = Convert.FromBase64String(PatientConnectionResources.TripleDESIV);
            DES.Padding = PaddingMode.PKCS7;

            // adjust input string so length is a multiple of 8
            iExtraChars = unencryptedData.Length % 8;
            if (iExtraChars > 0)
            {
                // Pads with NUL characters by character count, so a 13-character string gets 3
                // more to reach 16. PKCS7 then pads the UTF-8 bytes to whole 8-byte cipher blocks.
                unencryptedData = unencryptedData + new string((char)0, 8 - iExtraChars);
            }

            try
            {
                // FileMode.Create truncates an existing file before encryption begins, so the old
                // contents are gone even if a later step throws.
                FileStream fs = new FileStream(filePath, FileMode.Create);
                StreamWriter sw = new StreamWriter(fs);

                encoded = utf8.GetBytes(unencryptedData); // convert to bytes
                encoded = DES.CreateEncryptor().TransformFinalBlock(encoded, 0, encoded.GetLength(0)); // encrypt
                sEncoded = Convert.ToBase64String(encoded); // convert to base-64 string

                sw.Write(sEncoded); // write to file
                sw.Close();
                fs.Close();
            }
            catch (Exception e)
            {
                System.Console.Write(e.Message);
                throw e;
            }
        }



        public static string ProductVersion()
        {
            return ((AssemblyFileVersionAttribute)Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyFileVersionAttribute))).Version;
        }


        public static string AppVersion()
        {
            return string.Join(".", ProductVersion().Split(new char[] { '.' }).ToList().GetRange(0, 3).ToArray());
        }

        /// <summary>
        /// Returns true if server machine can be found
        /// </summary>
        /// <returns></returns>
        public static bool checkInternetConnection()
        {
            try
            {
                Dns.GetHostEntry(PatientConnectionResources.RISSTER_INTERNET_TEST_URL);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Any exception from the login post, whether from the network or from the credentials,
        /// gives false.
        /// </summary>
        public static bool checkLogin()
        {
            try
            {
                WebServices.Reset();
                global::PatientSafety.HttpClient.ReportManagerHttpClientWrapper.PostLogin(Global.AppConfig.Login, Global.AppConfig.Password);

                return true;
            }
            catch
            {
                return false;
            }
        }



     

        /// <summary>   
        /// show log-in page
        /// </summary> 
        public static AppConfiguration ValidateUser()
        {
            bool isValid = false;

            if (!String.IsNullOrEmpty(AppConfig.Login) && !String.IsNullOrEmpty(AppConfig.Password))
            {
                // Get validity from server support
                isValid = WebServices.Authenticate(AppConfig.Login, AppConfig.Password, ProductVersion());
            }
            IsUserAuthenticated = isValid;


            if (!isValid)
            {
                SolroTia.frmSettings frmSettings = new SolroTia.frmSettings();

                frmSettings.ucSetup1.txtLogin.Focus();

                frmSettings.ShowDialog();

                //now reinitialize app configuration
                Global.AppConfig = InitializeConfiguration();
            }


            return Global.AppConfig;

        }

        /// <summary>
        /// Builds first_last_org_birthdate from the current case, with the names lower-cased and
        /// the date as yyyy-MM-dd; first name First, last name Last and organization 7 give
        /// "first_last_7_" followed by the date. Returns empty when no organization is set. Throws
        /// when the patient, a name or the birth date is missing.
        /// </summary>
        public static string GetPatientId()
        {
            string nameFirst = Global.SleepTransactionData.Patient.NameFirst.ToLower();
            string nameLast = Global.SleepTransactionData.Patient.NameLast.ToLower();
            DateTime birthDate = Global.SleepTransactionData.Patient.BirthDate.Value;

            string organizationId = Global.AppConfig.DefaultOrganization_ID > 0 ? Global.AppConfig.DefaultOrganization_ID.ToString() : string.Empty;

            if (string.IsNullOrWhiteSpace(organizationId))
            {
                return string.Empty;
            }

            return nameFirst + "_" + nameLast + "_" + organizationId + "_" + birthDate.ToString("yyyy-MM-dd");
        }

        /// <summary>
        /// Uses the same layout as GetPatientId, but the names are used as given and are not
        /// lower-cased.
        /// </summary>
        public static string CreateScreeningIdentifyingString(string nameFirst, string nameLast, DateTime birthDate, string organization_ID)
        {
            return nameFirst + "_" + nameLast + "_" + organization_ID + "_" + birthDate.ToString("yyyy-MM-dd");
        }

        /// <summary>
        /// Returns null when no referring email is set, when the login check fails or when the
        /// service has no user with that email. Otherwise it copies the service's physician into
        /// the local Physician type. Each call makes a login request and a lookup request.
        /// </summary>
        public static Physician GetReferringPhysicianObject()
        {
            if (String.IsNullOrEmpty(AppConfig.DefaultPhysicianReferring_Email) || !checkLogin())
            {
                return null;
            }

            PatientSafety_Services.PatientSafety.Physician phy = WebServices.UserByEmail(AppConfig.DefaultPhysicianReferring_Email);

            if (phy == null)
            {
                return null;
            }

            Physician physician = new Physician
            {
                IdUser = phy.IdUser,
                IsRegisteredUser = phy.IsRegisteredUser,
                NameFirst = phy.NameFirst,
                NameLast = phy.NameLast,
                NPI = phy.NPI,
                Phone = phy.Phone,
                Email = phy.Email,
                City = phy.City,
            };

            return physician;
        }

        /// <summary>
        /// Follows the same steps as GetReferringPhysicianObject, using the interpreting
        /// physician's email.
        /// </summary>
        public static Physician GetInterpretingPhysicianObject()
        {
            if (String.IsNullOrEmpty(AppConfig.DefaultPhysicianInterpretting_Email) || !checkLogin())
            {
                return null;
            }

            PatientSafety_Services.PatientSafety.Physician phy = WebServices.UserByEmail(AppConfig.DefaultPhysicianInterpretting_Email);

            if (phy == null)
            {
                return null;
            }

            Physician physician = new Physician
            {
                IdUser = phy.IdUser,
                IsRegisteredUser = phy.IsRegisteredUser,
                NameFirst = phy.NameFirst,
                NameLast = phy.NameLast,
                NPI = phy.NPI,
                Phone = phy.Phone,
                Email = phy.Email,
                City = phy.City,
            };

            return physician;
        }

        /// <summary>
        /// Funciton returns true on success, false on failure
        /// </summary>
        /// <param name="emailaddress"></param>
        /// <returns></returns>
        public static bool isEmail(string emailaddress)
        {
            bool isEmail = true;
            try
            {
                System.Net.Mail.MailAddress m = new System.Net.Mail.MailAddress(emailaddress);
            }
            catch
            {
                isEmail = false;
            }

            return isEmail;
        }


        public static string CreateNotificationEmailBody()
        {
            // A new GUID between the two resource parts makes each body different.
            return PatientConnectionResources.NOTIFICATION_EMAIL_BODY_PREFIX + Guid.NewGuid() + PatientConnectionResources.NOTIFICATION_EMAIL_BODY_SUFFIX;
        }

        /// <summary>
        /// Null, or any text that contains the not-detected marker, becomes empty; other text is
        /// returned unchanged.
        /// </summary>
        public static string StripNonStringData(string toStrip)
        {
            if (toStrip == null)
            {
                return string.Empty;
            }

            return (toStrip.Contains(PatientConnectionResources.NOTDETECTED)) ? string.Empty : toStrip;
        }

        /// <summary>
        /// Returns true when the text contains the not-detected marker, and false for null.
        /// </summary>
        public static bool isDataDetected(string toCheck)
        {
            if (toCheck == null)
            {
                return false;
            }

            return (toCheck.Contains(PatientConnectionResources.NOTDETECTED));
        }

        public static void ShowConfigurationFolder()
        {

            var defaultPath = PatientConnectionResources.MAC_CONFIGURATION_FILES;
            var windowsServerVersion = PatientConnectionResources.WINDOWS_SERVER_CONFIGURATION_FILES;
            var windowsServerRemoteDesktopVersion = PatientConnectionResources.WINDOWS_SERVER_REMOTE_DESKTOP_CONFIGURATION_FILES;



            // Chooses the folder from the StartItem app setting. A value that matches none of the
            // four cases leaves the not-detected marker as the path handed to the shell.
            var startItemConfig = ConfigurationManager.AppSettings[PatientConnectionResources.STARTITEM];

            var envToUse = PatientConnectionResources.NOTDETECTED;


            if (startItemConfig == PatientConnectionResources.MAC_CONFIGURATION_FILES)
            {
                envToUse = defaultPath;
            }
            else if (startItemConfig == PatientConnectionResources.LOCAL)
            {
                envToUse = windowsServerVersion;
            }
            else if (startItemConfig == PatientConnectionResources.LOCALRDP)
            {
                envToUse = windowsServerRemoteDesktopVersion;
            }
            else if (startItemConfig == PatientConnectionResources.SLEEP_AIR_REMOTE_DESKTOP)
            {
                envToUse = PatientConnectionResources.SLEEP_AIR_CONFIGURATION_REMOTE_DESKTOP_FILES;
            }

            OpenWithShell(envToUse);

        }

        /// <summary>
        /// Opens a document or folder with the desktop's program for it. Mono's Process.Start
        /// does not hand a document to the desktop, so on Linux xdg-open does.
        /// </summary>
        public static void OpenWithShell(string path)
        {
            // The quotes keep a path with spaces together as a single xdg-open argument.
            if (Environment.OSVersion.Platform == PlatformID.Unix)
            {
                Process.Start(new ProcessStartInfo("xdg-open", "\"" + path + "\"") { UseShellExecute = false });
            }
            else
            {
                Process.Start(path);
            }
        }

        public static class Constants
        {
            public static class Urls
            {
                public const string OrganizationsUrl = "api/Organizations";
            }
        }

        /// <summary>
        /// Which screen the main view shows; the wizard's patient fields refresh it.
        /// </summary>
        public static ScreenState ScreenState = new ScreenState();

        /// <summary>
        /// The folder the wizard last saved its study rules from.
        /// </summary>
        public static string StartUpPath;

        /// <summary>
        /// Null until Main is set, so callers check for null before use.
        /// </summary>
        public static DocumentViewer DocumentViewer
        {
            get { return Main == null ? null : Main.documentViewer1; }
        }

        /// <summary>
        /// False when the settings file cannot be read.
        /// </summary>
        public static bool UserSettingsAvailable
        {
            // Reading AppConfig loads the file on first use. Invalid settings XML throws
            // InvalidOperationException, which counts as unavailable; other exceptions, such as a
            // failed save of default settings, still propagate.
            get
            {
                try
                {
                    return AppConfig != null;
                }
                catch (InvalidOperationException)
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Outside protected mode (-dev, the test oximeter) no credentials go to the service.
        /// </summary>
        public static bool IsProtectedMode()
        {
            return !DevMode;
        }

        /// <summary>
        /// The vendor's public key, which signs the licence files.
        /// </summary>
        private const string LicencePublicKey = "<RSAKeyValue><Modulus>sci5s3crivvrw2H+KBwdV6WSzGyOflJeaq+Dlu/GcGfTslkAMpFQN8omoYpFd4cMkezz/LpoFykvFyQLCLm/OwkTE8nRjvyBFQpi4WrEm4keuhPIJasR7gyQcYlsacqmh2aBq5tuslyUsCklotExKbjrevX9gBjNqN2+LYNC7RTZ5igcupJdrSkw6sv/ODxs4BhaYGxWJkbvmccEhP4orT6HEz8p1DTJdvZTns0BQB+x8IWdBMxpqmVJNMR/j36B9dV4VMe2PLaZQ2OvW0qx8gCcYBR4vC/AryNKaG17DG9+Pd2p6XCja9/NcYtXwRt9Wj7JYzMH9RI+6UIYXQhD/Q==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";

        /// <summary>
        /// True only with a licence file in the data folder (its text on the first line, the
        /// Base64 RSA-SHA256 signature on the second) that the vendor's public key verifies.
        /// </summary>
        public static bool IsMedicalDeviceLicensed()
        {
            // Line one is the signed text and line two is its Base64 signature. A one-line file,
            // bad Base64 or a failed key load counts as unlicensed, while I/O errors during the
            // read still propagate.
            string licencePath = AppDataPath + "license.key";
            if (!File.Exists(licencePath))
            {
                return false;
            }
            try
            {
                string[] licence = File.ReadAllLines(licencePath);
                using (var rsa = new RSACryptoServiceProvider())
                {
                    rsa.FromXmlString(LicencePublicKey);
                    // VerifyData hashes the UTF-8 bytes of the first line with SHA-256 and checks
                    // them against the signature. ReadAllLines strips line endings, so they are
                    // not part of the signed data.
                    return rsa.VerifyData(Encoding.UTF8.GetBytes(licence[0]), new SHA256CryptoServiceProvider(), Convert.FromBase64String(licence[1]));
                }
            }
            catch (Exception e) when (e is CryptographicException || e is FormatException || e is IndexOutOfRangeException)
            {
                return false;
            }
        }

        /// <summary>
        /// The cases stored in the data folder with their case files; a file that cannot be
        /// decrypted or read is left out.
        /// </summary>
        public static List<KeyValuePair<string, SleepTransactionData>> GetStoredCases()
        {
            var cases = new List<KeyValuePair<string, SleepTransactionData>>();
            // Only top-level files with the case-data extension are read, and each one is
            // decrypted and deserialized in full, so the cost grows with the number of stored
            // cases.
            foreach (string file in Directory.GetFiles(AppDataPath, "*" + PatientConnectionResources.EXTENSION_SLEEP_TRANSACTION_DATA))
            {
                try
                {
                    // An undecryptable file gives null XML and is dropped by the null check. XML
                    // that reads but does not match the type throws InvalidOperationException and
                    // is dropped by the catch. Any other exception stops the listing.
                    var data = DeserializeObject(GetSerializedObject(file), typeof(SleepTransactionData)) as SleepTransactionData;
                    if (data != null)
                    {
                        cases.Add(new KeyValuePair<string, SleepTransactionData>(file, data));
                    }
                }
                catch (InvalidOperationException)
                {
                }
            }
            return cases;
        }

        public static ComboBox GetPatientNameCombo()
        {
            return Main == null ? null : Main.patientCombo;
        }

        /// <summary>
        /// Lists the patients of the stored cases of the chosen organization, each name once.
        /// </summary>
        public static void FillThePatientCombo(ComboBox combo)
        {
            // A null combo is ignored; otherwise the list is rebuilt from disk on every call.
            if (combo == null)
            {
                return;
            }
            combo.Items.Clear();
            // Keeps cases that have a patient and whose organization matches the default one. It
            // joins first and last name with a space and drops exact duplicates; names that differ
            // only in case still count as different.
            foreach (string name in GetStoredCases()
                .Where(c => c.Value.Patient != null && c.Value.Id_Organization == AppConfig.DefaultOrganization_ID)
                .Select(c => c.Value.Patient.NameFirst + " " + c.Value.Patient.NameLast).Distinct())
            {
                combo.Items.Add(name);
            }
        }
    }

    /// <summary>
    /// The screen the main view shows: the case list alone on Main, the wizard beside it on the others.
    /// </summary>
    public class ScreenState
    {
        public ScreenStates Current;

        /// <summary>
        /// Does nothing until Main is set; after that it shows the current state in the main view.
        /// </summary>
        public void Refresh()
        {
            if (Global.Main != null)
            {
                Global.Main.ShowScreen(Current);
            }
        }
    }
}
