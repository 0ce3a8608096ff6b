namespace Cybevex.Generation.Resources {
    /// <summary>
    ///   A strongly-typed resource class for the keys in Strings.resx that this project reads.
    /// </summary>
    internal class Strings {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Strings() {
        }

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("Cybevex.Generation.Resources.Strings", typeof(Strings).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>Shown in place of empty workflow comments.</summary>
        internal static string None {
            get { return ResourceManager.GetString("None", resourceCulture); }
        }

        /// <summary>Sheet name and counter of a repeated sheet ({0} is cut to 26 characters).</summary>
        internal static string SheetRenameCounter {
            get { return ResourceManager.GetString("SheetRenameCounter", resourceCulture); }
        }

        /// <summary>Stamp on documents generated under an evaluation licence ({0}: line break).</summary>
        internal static string DemoStamp {
            get { return ResourceManager.GetString("DemoStamp", resourceCulture); }
        }

        /// <summary>Stamp on documents generated under a test licence ({0}: line break).</summary>
        internal static string TestStamp {
            get { return ResourceManager.GetString("TestStamp", resourceCulture); }
        }
    }
}
