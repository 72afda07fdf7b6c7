namespace Remote_Control.Properties {
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Remote_Control.Properties.Resources", typeof(Resources).Assembly);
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
        
        internal static string ABOUT_EmailSupport {
            get {
                return ResourceManager.GetString("ABOUT_EmailSupport", resourceCulture);
            }
        }
        
        internal static string AUTO_SessionFailed {
            get {
                return ResourceManager.GetString("AUTO_SessionFailed", resourceCulture);
            }
        }
        
        internal static string CONNECT_CouldNotBeEstablished {
            get {
                return ResourceManager.GetString("CONNECT_CouldNotBeEstablished", resourceCulture);
            }
        }
        
        internal static string CONNECT_DnsNoIpv4 {
            get {
                return ResourceManager.GetString("CONNECT_DnsNoIpv4", resourceCulture);
            }
        }
        
        internal static string CONNECT_DnsResolutionError {
            get {
                return ResourceManager.GetString("CONNECT_DnsResolutionError", resourceCulture);
            }
        }
        
        internal static string CONNECT_Established {
            get {
                return ResourceManager.GetString("CONNECT_Established", resourceCulture);
            }
        }
        
        internal static string CONNECT_Lost {
            get {
                return ResourceManager.GetString("CONNECT_Lost", resourceCulture);
            }
        }
        
        internal static string ERROR_Unexpected {
            get {
                return ResourceManager.GetString("ERROR_Unexpected", resourceCulture);
            }
        }
        
        internal static string GEN_English {
            get {
                return ResourceManager.GetString("GEN_English", resourceCulture);
            }
        }
        
        internal static string GEN_French {
            get {
                return ResourceManager.GetString("GEN_French", resourceCulture);
            }
        }
        
        internal static string GEN_German {
            get {
                return ResourceManager.GetString("GEN_German", resourceCulture);
            }
        }
        
        internal static string GEN_UrlPmg {
            get {
                return ResourceManager.GetString("GEN_UrlPmg", resourceCulture);
            }
        }
        
        internal static string SEARCH_NoMoreOccurrences {
            get {
                return ResourceManager.GetString("SEARCH_NoMoreOccurrences", resourceCulture);
            }
        }
        
        internal static string SEARCH_NotFound {
            get {
                return ResourceManager.GetString("SEARCH_NotFound", resourceCulture);
            }
        }
        
        internal static string SESSION_Start {
            get {
                return ResourceManager.GetString("SESSION_Start", resourceCulture);
            }
        }
        
        internal static string SESSION_Stop {
            get {
                return ResourceManager.GetString("SESSION_Stop", resourceCulture);
            }
        }
        
        internal static string STATUS_NoLinkToService {
            get {
                return ResourceManager.GetString("STATUS_NoLinkToService", resourceCulture);
            }
        }
        
        internal static string STATUS_Tooltip_Connect {
            get {
                return ResourceManager.GetString("STATUS_Tooltip_Connect", resourceCulture);
            }
        }
    }
}
