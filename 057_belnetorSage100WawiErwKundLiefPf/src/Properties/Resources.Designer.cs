using System.ComponentModel;
using System.Globalization;
using System.Resources;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.Properties
{
    internal class Resources
    {
        private static ResourceManager resourceMan;
        private static CultureInfo resourceCulture;

        internal Resources()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    var manager = new ResourceManager(
                        "belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.Properties.Resources",
                        typeof(Resources).Assembly);
                    resourceMan = manager;
                }
                return resourceMan;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static CultureInfo Culture
        {
            get => resourceCulture;
            set => resourceCulture = value;
        }

        internal static string AIElementArtikelnummer => ResourceManager.GetString("AIElementArtikelnummer", resourceCulture);

        internal static string AIElementBreite => ResourceManager.GetString("AIElementBreite", resourceCulture);

        internal static string AIElementBruttogewicht => ResourceManager.GetString("AIElementBruttogewicht", resourceCulture);

        internal static string AIElementCharge => ResourceManager.GetString("AIElementCharge", resourceCulture);

        internal static string AIElementEANHandelseinheit => ResourceManager.GetString("AIElementEANHandelseinheit", resourceCulture);

        internal static string AIElementEANVerbrauchereinheit => ResourceManager.GetString("AIElementEANVerbrauchereinheit", resourceCulture);

        internal static string AIElementFNC1CharacterASCII => ResourceManager.GetString("AIElementFNC1CharacterASCII", resourceCulture);

        internal static string AIElementHerstellungsdatum => ResourceManager.GetString("AIElementHerstellungsdatum", resourceCulture);

        internal static string AIElementHoehe => ResourceManager.GetString("AIElementHoehe", resourceCulture);

        internal static string AIElementLaenge => ResourceManager.GetString("AIElementLaenge", resourceCulture);

        internal static string AIElementMengeHandelseinheiten => ResourceManager.GetString("AIElementMengeHandelseinheiten", resourceCulture);

        internal static string AIElementMengeVerbrauchereinheiten => ResourceManager.GetString("AIElementMengeVerbrauchereinheiten", resourceCulture);

        internal static string AIElementNettogewicht => ResourceManager.GetString("AIElementNettogewicht", resourceCulture);

        internal static string AIElementNVE => ResourceManager.GetString("AIElementNVE", resourceCulture);

        internal static string AIElementSeriennummer => ResourceManager.GetString("AIElementSeriennummer", resourceCulture);

        internal static string AIElementVerfallsdatum => ResourceManager.GetString("AIElementVerfallsdatum", resourceCulture);

        internal static string ErrNummernkreisEnde => ResourceManager.GetString("ErrNummernkreisEnde", resourceCulture);

        internal static string ErrorObjectInitFailed => ResourceManager.GetString("ErrorObjectInitFailed", resourceCulture);

        internal static string ErrRFIDRead => ResourceManager.GetString("ErrRFIDRead", resourceCulture);

        internal static string ErrRFIDReaderClose => ResourceManager.GetString("ErrRFIDReaderClose", resourceCulture);

        internal static string ErrRFIDReaderConnect => ResourceManager.GetString("ErrRFIDReaderConnect", resourceCulture);

        internal static string ErrRFIDReaderInit => ResourceManager.GetString("ErrRFIDReaderInit", resourceCulture);

        internal static string ErrRFIDTagRecognition => ResourceManager.GetString("ErrRFIDTagRecognition", resourceCulture);

        internal static string ErrRFIDWrite => ResourceManager.GetString("ErrRFIDWrite", resourceCulture);

        internal static string ErrRFIDWriteCountTooLess => ResourceManager.GetString("ErrRFIDWriteCountTooLess", resourceCulture);

        internal static string ErrRFIDWriteCountTooMuch => ResourceManager.GetString("ErrRFIDWriteCountTooMuch", resourceCulture);

        internal static string ErrRFIDWriteWithReason => ResourceManager.GetString("ErrRFIDWriteWithReason", resourceCulture);

        internal static string ErrSGTINBuild => ResourceManager.GetString("ErrSGTINBuild", resourceCulture);
    }
}
