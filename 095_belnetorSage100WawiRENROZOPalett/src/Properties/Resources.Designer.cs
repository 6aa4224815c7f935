namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Properties
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class Resources
    {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources()
        {
        }

        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if ((resourceMan == null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("belnetor.Sage100.Wawi.RVB.Paletten.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        internal static string ErrDruckerConfigNotValid {
            get {
                return ResourceManager.GetString("ErrDruckerConfigNotValid", resourceCulture);
            }
        }

        internal static string ErrorInventurNotInitialized {
            get {
                return ResourceManager.GetString("ErrorInventurNotInitialized", resourceCulture);
            }
        }

        internal static string ErrorObjectInitFailed {
            get {
                return ResourceManager.GetString("ErrorObjectInitFailed", resourceCulture);
            }
        }

        internal static string InfoKommBelegUmbuchung {
            get {
                return ResourceManager.GetString("InfoKommBelegUmbuchung", resourceCulture);
            }
        }

        internal static string InfoPalettenKorrekturUmbuchung {
            get {
                return ResourceManager.GetString("InfoPalettenKorrekturUmbuchung", resourceCulture);
            }
        }

        internal static string InfoPalManagerLagerJobStandartText {
            get {
                return ResourceManager.GetString("InfoPalManagerLagerJobStandartText", resourceCulture);
            }
        }
    }
}
