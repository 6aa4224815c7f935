namespace belnetor.Shared.Data.Properties {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class Resources {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null))
                    resourceMan = new global::System.Resources.ResourceManager("belnetor.Shared.Data.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        /// <summary>Connection {0} already exists.</summary>
        internal static string errConnectionExists => ResourceManager.GetString("errConnectionExists", Culture);

        /// <summary>Connection {0} does not exist.</summary>
        internal static string errConnectionNotExists => ResourceManager.GetString("errConnectionNotExists", Culture);

        /// <summary>The global connection is not defined.</summary>
        internal static string errGlobalConnectionNotDefined => ResourceManager.GetString("errGlobalConnectionNotDefined", Culture);
    }
}
