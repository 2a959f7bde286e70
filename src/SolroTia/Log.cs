/*
 * Writes a plain-text log file in the data folder. ClearLog must run first, because it sets the
 * file path; it also moves the previous run's log onto a history file and caps that history near 1
 * MiB. Every write opens the file for appending, writes and closes it again, so each entry reaches
 * disk at once and no handle stays open between calls.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;

namespace SolroTia
{
    public static class Log
    {

        static string filePath;
        static FileStream logStream;


        public static FileStream LogStream
        {
            get
            {
                // Reuses the stream only while it is still writable. Since every writer closes it,
                // each write in practice reopens the file, and File.Open throws if ClearLog has
                // not yet set the path.
                if (logStream != null && logStream.CanWrite)
                {
                    return logStream;
                }


                logStream = File.Open(filePath, FileMode.Append, FileAccess.Write);

                return logStream;
            }
        }

        public static void ClearLog()
        {
            filePath = Global.AppDataPath + PatientConnectionResources.LOG_FILENAME;



            if (File.Exists(filePath))
            {
                string LogHistoryPath = Global.AppDataPath + PatientConnectionResources.LOG_HISTORY_FILENAME;
                string appFlags = PatientConnectionResources.LOG_APP_FLAG;


                if (File.Exists(LogHistoryPath))
                {

                    FileInfo finfo = new FileInfo(LogHistoryPath);
                    int numBytes = 1048576;

                    // When the history grows past 1 MiB (1048576 bytes), only its last 1 MiB is
                    // kept; a 1,500,000-byte file keeps the bytes from offset 451,424 onward.
                    if (finfo.Length > numBytes)
                    {
                        byte[] roll = new byte[numBytes];

                        using (FileStream sourceStream = new FileStream(LogHistoryPath, FileMode.Open))
                        {
                            var startIndex = finfo.Length - numBytes;

                            sourceStream.Seek(startIndex, SeekOrigin.Begin);
                            sourceStream.Read(roll, 0, numBytes);
                        }

                        File.WriteAllBytes(LogHistoryPath, roll);

                        string cleanIt = File.ReadAllText(LogHistoryPath);
                        int flagIndex = cleanIt.IndexOf(appFlags);


                        // Removes the text up to and including the first run marker, so the
                        // history begins just after a marker. TrimStart with an empty array trims
                        // leading white space.
                        if (flagIndex != -1 && cleanIt.Length > appFlags.Length)
                        {
                            cleanIt = cleanIt.Substring(flagIndex + appFlags.Length);
                            cleanIt = cleanIt.TrimStart(new char[] { });
                            File.WriteAllText(LogHistoryPath, cleanIt);
                        }
                    }


                    // Appends each run as blank lines, the marker, more blank lines and the old
                    // log. The old log is then deleted so this run starts a new file.
                    string currentLog = File.ReadAllText(filePath);

                    File.AppendAllText(LogHistoryPath, System.Environment.NewLine + System.Environment.NewLine);
                    File.AppendAllText(LogHistoryPath, appFlags);
                    File.AppendAllText(LogHistoryPath, System.Environment.NewLine + System.Environment.NewLine);
                    File.AppendAllText(LogHistoryPath, currentLog);

                    File.Delete(filePath);
                }
                else
                {
                    // Without a history file, the old log simply becomes the history.
                    File.Copy(filePath, LogHistoryPath, true);
                    File.Delete(filePath);
                }
            }

        }

        public static void EnterLogBlock()
        {
            // UTF8Encoding(true) only changes GetPreamble; GetBytes writes no byte-order mark, so
            // entries can be appended without stray marks.
            byte[] newDataForCurrentLog = new UTF8Encoding(true).GetBytes(System.Environment.NewLine);
            LogStream.Write(newDataForCurrentLog, 0, newDataForCurrentLog.Length);
            LogStream.Close();
        }

        public static void AddNewLogEntry(string text)
        {
            byte[] newDataForCurrentLog = new UTF8Encoding(true).GetBytes(System.Environment.NewLine + DateTime.Now.ToString(PatientConnectionResources.NEW_ENTRY_FORMAT) + PatientConnectionResources.COLON + text);
            LogStream.Write(newDataForCurrentLog, 0, newDataForCurrentLog.Length);
            LogStream.Close();
        }

        public static void AppendToLogEntry(string text)
        {
            byte[] newDataForCurrentLog = new UTF8Encoding(true).GetBytes(text);
            LogStream.Write(newDataForCurrentLog, 0, newDataForCurrentLog.Length);
            LogStream.Close();
        }



    }
}
