/*
 * Starts the desktop app. It adds TLS 1.0 to 1.2 for outgoing calls, installs handlers for
 * unhandled exceptions, makes sure the data folder exists and reads the dev flag from the command
 * line. When no other process of the same name is running, it rotates the log and shows the
 * service-communication dialog; unless that dialog returns Abort, it runs the main form until the
 * form closes. When another copy is running, it sends show commands to that copy's window instead.
 * Unhandled exceptions are logged, reported to the web service when it is reachable, shown to the
 * user, and then end the app.
 */
using System;
using System.Linq;
using System.Timers;
using System.IO;
using System.Windows.Forms;
using System.Web.Services;
using System.Web.Services.Protocols;
using SolroTia.UI;
using System.Threading;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Net;

namespace SolroTia
{
    /// <summary>
    /// Responsible for handling life of app from start to finish
    /// </summary>
    public class ConnectionCenter
    {

        [DllImport("User32.dll")]
        public static extern Int32 ShowWindowAsync(IntPtr hWnd, Int32 nCmdShow);

        [STAThread]
        static void Main(string[] args)
        {
            #region Verify Web Certificate

            // OR-ing keeps any protocols that are already enabled and adds the three TLS versions
            // to them.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls
               | SecurityProtocolType.Tls11
               | SecurityProtocolType.Tls12;

          

            #endregion

            var isNewWindowNeeded = false;


            Application.EnableVisualStyles();
            // Both handlers are wired before any form opens. CatchException mode sends UI-thread
            // exceptions to ThreadException, and the domain handler gets exceptions raised on
            // other threads.
            Application.ThreadException += new ThreadExceptionEventHandler(Application_ThreadException);
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
            AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);

            // Log and the settings code write straight into this folder, so it must exist before
            // either of them runs.
            var dataFolder = new DirectoryInfo(Global.AppDataPath);




            if (!dataFolder.Exists)
            {
                dataFolder.Create();
            }


            foreach (var arg in args)
            {
                // An argument equal to the dev marker turns on dev mode, which makes
                // Global.IsProtectedMode return false.
                if (arg == PatientConnectionResources.DEV)
                {
                    Global.DevMode = true;
                }
            }


            // The list also holds this process, so a count of one or less means no other copy is
            // running.
            var instances = Process.GetProcessesByName(PatientConnectionResources.PROCESS_NAME);

            if (isNewWindowNeeded)
            {

                Log.ClearLog();
                var frmServiceCommunicationHolder = new frmServiceCommunication(false);
                if (frmServiceCommunicationHolder.ShowDialog() != DialogResult.Abort)
                {
                    Log.AddNewLogEntry(PatientConnectionResources.INITIALIZING_APP_CENTER);

                    Application.Run(new frmMain());

                    Log.AddNewLogEntry(PatientConnectionResources.SHUTINGDOWNAPPCENTER);
                }
            }
            else if (instances.Length <= 1)
            {
                Log.ClearLog();
                var frmServiceCommunicationHolder = new frmServiceCommunication(false);
                // The dialog is modal and comes before the main form; an Abort result ends Main
                // without starting the message loop.
                if (frmServiceCommunicationHolder.ShowDialog() != DialogResult.Abort)
                {
                    Log.AddNewLogEntry(PatientConnectionResources.INITIALIZING_APP_CENTER);

                    Application.Run(new frmMain());

                    Log.AddNewLogEntry(PatientConnectionResources.SHUTINGDOWNAPPCENTER);
                }
            }
            else
            {
                // Picks the first process whose id differs from this one. Its main window then
                // gets the two show-state codes, in this order.
                var running = instances.First(p => p.Id != Process.GetCurrentProcess().Id);
                ShowWindowAsync(running.MainWindowHandle, 2);
                ShowWindowAsync(running.MainWindowHandle, 9);
            }





        }

        private static void Application_ThreadException(object sender, ThreadExceptionEventArgs e)
        {
            // If handling the exception fails in turn, that failure is logged and the general
            // error message is shown; the finally block exits the app either way.
            try
            {
                ExceptionHandler(e.Exception);
            }
            catch (Exception nested)
            {
                LogException(nested);
                ShowReloadAppMessage();
            }
            finally
            {
                Application.Exit();
            }
        }

        private static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            try
            {
                // ExceptionObject is typed as object. If it is not an Exception, the cast throws
                // and the catch branch logs that exception instead.
                ExceptionHandler((Exception)e.ExceptionObject);
            }
            catch (Exception nested)
            {
                LogException(nested);
                ShowReloadAppMessage();
            }
            finally
            {
                Application.Exit();

            }
        }

        /// <summary>
        /// Sends the stack text only when the DNS check succeeds. A failed send is written to the
        /// console and not rethrown.
        /// </summary>
        public static void ReportError(string stackexception)
        {
            if (Global.checkInternetConnection())
            {
                try
                {
                    Global.WebServices.ReportException(stackexception, Global.AppConfig.Login, DateTime.Now, Environment.MachineName, PatientConnectionResources.NOTDETECTED);
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.Message);
                }
            }
            else
            {
                Console.WriteLine("UNABLE TO COMMUNICATE WITH REPORTING SERVICE! EXITING.");
            }
        }

        static void ExceptionHandler(Exception e)
        {
            LogException(e);

            // Exceptions from web or SOAP calls are not sent back to the service. They get the
            // reporting-error warning instead, as does any exception raised while the DNS check
            // fails.
            if (Global.checkInternetConnection() && !(e is WebException || e is SoapException))
            {
                Global.WebServices.ReportException(e.Message + Environment.NewLine + e.StackTrace, Global.AppConfig.Login, DateTime.Now, Environment.MachineName, PatientConnectionResources.NOTDETECTED);
                ShowReloadAppMessage();
                Application.Exit();
            }
            else
            {
                MessageBox.Show(PatientConnectionResources.WEBSERVICEREPORTINGERROR, PatientConnectionResources.APPNAME, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Application.Exit();
            }
        }

        private static void ShowReloadAppMessage()
        {
            MessageBox.Show(PatientConnectionResources.NOTIFYGENERALERROR, PatientConnectionResources.APPNAME, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Puts the message and the stack trace between two blank lines. Each Log call opens and
        /// closes the log file on its own.
        /// </summary>
        static void LogException(Exception e)
        {
            Log.EnterLogBlock();
            Log.AddNewLogEntry(PatientConnectionResources.EXCEPTIONRESULT + e.Message);
            Log.AddNewLogEntry(PatientConnectionResources.STACKTRACE + Environment.NewLine + Environment.NewLine + e.StackTrace);

            Log.EnterLogBlock();
        }
    }
}
