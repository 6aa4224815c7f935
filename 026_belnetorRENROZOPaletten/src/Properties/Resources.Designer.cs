namespace belnetor.RENROZO.Paletten.Properties
{
    [global::System.CodeDom.Compiler.GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCode]
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources()
        {
        }

        [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    var temp = new global::System.Resources.ResourceManager("belnetor.RVB.Paletten.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsable(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string AIElementArtikelnummer
        {
            get { return ResourceManager.GetString("AIElementArtikelnummer", resourceCulture); }
        }

        internal static string AIElementBreite
        {
            get { return ResourceManager.GetString("AIElementBreite", resourceCulture); }
        }

        internal static string AIElementBruttogewicht
        {
            get { return ResourceManager.GetString("AIElementBruttogewicht", resourceCulture); }
        }

        internal static string AIElementCharge
        {
            get { return ResourceManager.GetString("AIElementCharge", resourceCulture); }
        }

        internal static string AIElementEANHandelseinheit
        {
            get { return ResourceManager.GetString("AIElementEANHandelseinheit", resourceCulture); }
        }

        internal static string AIElementEANVerbrauchereinheit
        {
            get { return ResourceManager.GetString("AIElementEANVerbrauchereinheit", resourceCulture); }
        }

        internal static string AIElementFNC1CharacterASCII
        {
            get { return ResourceManager.GetString("AIElementFNC1CharacterASCII", resourceCulture); }
        }

        internal static string AIElementHerstellungsdatum
        {
            get { return ResourceManager.GetString("AIElementHerstellungsdatum", resourceCulture); }
        }

        internal static string AIElementHoehe
        {
            get { return ResourceManager.GetString("AIElementHoehe", resourceCulture); }
        }

        internal static string AIElementLaenge
        {
            get { return ResourceManager.GetString("AIElementLaenge", resourceCulture); }
        }

        internal static string AIElementMengeHandelseinheiten
        {
            get { return ResourceManager.GetString("AIElementMengeHandelseinheiten", resourceCulture); }
        }

        internal static string AIElementMengeVerbrauchereinheiten
        {
            get { return ResourceManager.GetString("AIElementMengeVerbrauchereinheiten", resourceCulture); }
        }

        internal static string AIElementNettogewicht
        {
            get { return ResourceManager.GetString("AIElementNettogewicht", resourceCulture); }
        }

        internal static string AIElementNVE
        {
            get { return ResourceManager.GetString("AIElementNVE", resourceCulture); }
        }

        internal static string AIElementSeriennummer
        {
            get { return ResourceManager.GetString("AIElementSeriennummer", resourceCulture); }
        }

        internal static string AIElementVerfallsdatum
        {
            get { return ResourceManager.GetString("AIElementVerfallsdatum", resourceCulture); }
        }

        internal static string ErrorObjectInitFailed
        {
            get { return ResourceManager.GetString("ErrorObjectInitFailed", resourceCulture); }
        }
    }
}
