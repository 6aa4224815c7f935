namespace belnetor.RENROZO.Seriennummern.Properties {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class Resources {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null))
                    resourceMan = new global::System.Resources.ResourceManager("belnetor.RENROZO.Seriennummern.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        /// <summary>No best-before generator is defined for article {0}.</summary>
        internal static string ErrorNoMhdGeneratorDefined => ResourceManager.GetString("ErrorNoMhdGeneratorDefined", Culture);

        /// <summary>No serial-number rule is defined for article {0}.</summary>
        internal static string ErrorNoSeriennummerGeneratorDefined => ResourceManager.GetString("ErrorNoSeriennummerGeneratorDefined", Culture);
    }
}
