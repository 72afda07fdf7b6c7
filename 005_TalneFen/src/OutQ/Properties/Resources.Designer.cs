namespace OutQ.Properties {
    /// <summary>
    ///   Een sterk getypeerde resourceklasse voor het zoeken naar gelokaliseerde tekenreeksen.
    /// </summary>
    // Deze klasse is automatisch gegenereerd door de klasse StronglyTypedResourceBuilder
    // met gebruik van een hulpprogramma, zoals ResGen of Visual Studio.
    // Als u een lid wilt toevoegen of verwijderen, bewerkt u het .ResX-bestand en voert u vervolgens
    // ResGen opnieuw uit met de optie /str, of u herbouwt het VS-project.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        /// <summary>
        ///   Retourneert de in de cache opgeslagen ResourceManager-exemplaar dat wordt gebruikt door deze klasse.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("OutQ.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Overschrijft de huidige threadeigenschap CurrentUICulture voor alle
        ///   resourcezoekopdrachten die worden uitgevoerd met behulp van deze sterk getypeerde resourceklasse.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die Cancel lijkt te zijn.
        /// </summary>
        internal static string GEN_Cancel {
            get {
                return ResourceManager.GetString("GEN_Cancel", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die Close lijkt te zijn.
        /// </summary>
        internal static string GEN_Close {
            get {
                return ResourceManager.GetString("GEN_Close", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die n.v.t. lijkt te zijn.
        /// </summary>
        internal static string GEN_NotAvailable {
            get {
                return ResourceManager.GetString("GEN_NotAvailable", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die Save lijkt te zijn.
        /// </summary>
        internal static string GEN_Save {
            get {
                return ResourceManager.GetString("GEN_Save", resourceCulture);
            }
        }
        
        internal static string MAIN_OutgoingMailProblem {
            get {
                return ResourceManager.GetString("MAIN_OutgoingMailProblem", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die Confirm Delete of item &apos;{0}&apos;? lijkt te zijn.
        /// </summary>
        internal static string OUTQ_ConfirmDelete {
            get {
                return ResourceManager.GetString("OUTQ_ConfirmDelete", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die Create shortcut on the desktop lijkt te zijn.
        /// </summary>
        internal static string OUTQ_CreateShortcut {
            get {
                return ResourceManager.GetString("OUTQ_CreateShortcut", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die No longer in queue lijkt te zijn.
        /// </summary>
        internal static string OUTQ_NoLongerInQueue {
            get {
                return ResourceManager.GetString("OUTQ_NoLongerInQueue", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die High lijkt te zijn.
        /// </summary>
        internal static string OUTQPRIORITY_High {
            get {
                return ResourceManager.GetString("OUTQPRIORITY_High", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die Low lijkt te zijn.
        /// </summary>
        internal static string OUTQPRIORITY_Low {
            get {
                return ResourceManager.GetString("OUTQPRIORITY_Low", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die Normal lijkt te zijn.
        /// </summary>
        internal static string OUTQPRIORITY_Normal {
            get {
                return ResourceManager.GetString("OUTQPRIORITY_Normal", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Zoekt naar een gelokaliseerde tekenreeks die BribeVio Outgoing Queue Management lijkt te zijn.
        /// </summary>
        internal static string PROGRAM_Title {
            get {
                return ResourceManager.GetString("PROGRAM_Title", resourceCulture);
            }
        }
    }
}
