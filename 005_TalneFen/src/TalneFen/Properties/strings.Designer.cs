namespace TalneFen.Properties {
    /// <summary>
    /// Strongly typed access to the strings of strings.resx (messages of the configuration loader).
    /// </summary>
    public class strings {
        private static global::System.Resources.ResourceManager resourceMan;

        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("TalneFen.Properties.strings", typeof(strings).Assembly);
                }
                return resourceMan;
            }
        }

        public static global::System.Globalization.CultureInfo Culture { get; set; }

        public static string GEN_Pop3Accounts { get { return ResourceManager.GetString("GEN_Pop3Accounts", Culture); } }
        public static string GEN_Recipients { get { return ResourceManager.GetString("GEN_Recipients", Culture); } }
        public static string MAIN_OutgoingMailProblem { get { return ResourceManager.GetString("MAIN_OutgoingMailProblem", Culture); } }
        public static string MAIN_Pop3AccountsProblem { get { return ResourceManager.GetString("MAIN_Pop3AccountsProblem", Culture); } }
        public static string MAIN_RecipientsProblem { get { return ResourceManager.GetString("MAIN_RecipientsProblem", Culture); } }
        public static string MAIN_RulesProblem { get { return ResourceManager.GetString("MAIN_RulesProblem", Culture); } }
        public static string MAIN_TooMany { get { return ResourceManager.GetString("MAIN_TooMany", Culture); } }
    }
}
