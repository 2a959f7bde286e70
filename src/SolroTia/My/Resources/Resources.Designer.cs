namespace My.Resources
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources
    {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("SolroTia.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static System.Drawing.Bitmap action_up {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("action_up", resourceCulture)));
            }
        }
        
        internal static System.Drawing.Bitmap Add_misc_box_blue_md {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("Add_misc_box_blue_md", resourceCulture)));
            }
        }
        
        internal static System.Drawing.Bitmap Add_misc_box_blue_sm {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("Add_misc_box_blue_sm", resourceCulture)));
            }
        }
        
        internal static System.Drawing.Bitmap addtoserver {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("addtoserver", resourceCulture)));
            }
        }
        
        internal static System.Drawing.Bitmap annotation_2 {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("annotation_2", resourceCulture)));
            }
        }
        
        internal static System.Drawing.Bitmap checkmark {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("checkmark", resourceCulture)));
            }
        }
        
        internal static System.Drawing.Bitmap copy {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("copy", resourceCulture)));
            }
        }
        
        internal static System.Drawing.Bitmap delete_database {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("delete_database", resourceCulture)));
            }
        }
        
        internal static System.Drawing.Bitmap done_recorder_icon {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("done_recorder_icon", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap flashtest2 {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("flashtest2", resourceCulture)));
            }
        }

        internal static System.Drawing.Icon icomon {
            get {
                object obj = ResourceManager.GetObject("icomon", resourceCulture);
                return ((System.Drawing.Icon)(obj));
            }
        }

        internal static System.Drawing.Bitmap Patient {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("Patient", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap upload_icon {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("upload_icon", resourceCulture)));
            }
        }

        internal static string Space {
            get {
                return ResourceManager.GetString("Space", resourceCulture);
            }
        }

        internal static string EdfExtension {
            get {
                return ResourceManager.GetString("EdfExtension", resourceCulture);
            }
        }

        internal static string OpenCase {
            get {
                return ResourceManager.GetString("OpenCase", resourceCulture);
            }
        }

        internal static string Configuration_Settings_Incorrect {
            get {
                return ResourceManager.GetString("Configuration_Settings_Incorrect", resourceCulture);
            }
        }

        internal static string CreatedPdf {
            get {
                return ResourceManager.GetString("CreatedPdf", resourceCulture);
            }
        }

        internal static string ExceptionLabel {
            get {
                return ResourceManager.GetString("ExceptionLabel", resourceCulture);
            }
        }

        internal static string StackTraceLabel {
            get {
                return ResourceManager.GetString("StackTraceLabel", resourceCulture);
            }
        }

        internal static string ResumeCase {
            get {
                return ResourceManager.GetString("ResumeCase", resourceCulture);
            }
        }

        internal static string NotAuthenticated {
            get {
                return ResourceManager.GetString("NotAuthenticated", resourceCulture);
            }
        }

        internal static string FileCaption {
            get {
                return ResourceManager.GetString("FileCaption", resourceCulture);
            }
        }

        internal static string PdfEndTimeFormat {
            get {
                return ResourceManager.GetString("PdfEndTimeFormat", resourceCulture);
            }
        }

        internal static string PdfStartTimeFormat {
            get {
                return ResourceManager.GetString("PdfStartTimeFormat", resourceCulture);
            }
        }

        internal static string Log_DateTime_Format {
            get {
                return ResourceManager.GetString("Log_DateTime_Format", resourceCulture);
            }
        }

        internal static string ExportSleepStudy {
            get {
                return ResourceManager.GetString("ExportSleepStudy", resourceCulture);
            }
        }

        internal static string Report {
            get {
                return ResourceManager.GetString("Report", resourceCulture);
            }
        }

        internal static string ReportPdfExtension {
            get {
                return ResourceManager.GetString("ReportPdfExtension", resourceCulture);
            }
        }

        internal static string PatientNameFormat {
            get {
                return ResourceManager.GetString("PatientNameFormat", resourceCulture);
            }
        }

        internal static string Specialist_Input {
            get {
                return ResourceManager.GetString("Specialist_Input", resourceCulture);
            }
        }

        internal static string StringZeroValue {
            get {
                return ResourceManager.GetString("StringZeroValue", resourceCulture);
            }
        }

        internal static string Symbol126 {
            get {
                return ResourceManager.GetString("Symbol126", resourceCulture);
            }
        }

        internal static string UserPasswordWithValue {
            get {
                return ResourceManager.GetString("UserPasswordWithValue", resourceCulture);
            }
        }

        internal static string WebException {
            get {
                return ResourceManager.GetString("WebException", resourceCulture);
            }
        }

        internal static string Web_Output {
            get {
                return ResourceManager.GetString("Web_Output", resourceCulture);
            }
        }

        internal static string guidCase {
            get {
                return ResourceManager.GetString("guidCase", resourceCulture);
            }
        }

        internal static System.Drawing.Bitmap greenlineCaption2 {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("greenlineCaption2", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap oximeter_icon {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("oximeter_icon", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap Warning {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("Warning", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap Right {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("Right", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap icon_crashed {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("icon_crashed", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap icon_data_is_incomplete {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("icon_data_is_incomplete", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap icon_have_transaction {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("icon_have_transaction", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap icon_data_is_stored_on_server {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("icon_data_is_stored_on_server", resourceCulture)));
            }
        }
    }
}
