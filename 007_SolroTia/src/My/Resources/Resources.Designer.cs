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
    }
}
