/*
 * Holds the licensing constants that SecurityHelper.LicValid hands to Security.LicValid: the
 * revision, the client-check and light-version flags and the device licence name. It also holds
 * the app id enum and the app name.
 */
namespace belnetor.Sage100.Wawi.VerpackVerordnung;

public static class Constants
{
    public struct Lizenzierung
    {
        /// <summary>
        /// The enum value is cast to short and passed as the app id to Security.LicValid.
        /// </summary>
        public enum SecurityApps
        {
            Unknown = 0,
            VerpackVerordnung = 71
        }

        public struct AppNames
        {
            public const string SecurityAppNameVerpackVerordnung = "Verpackungsverordnung";
        }

        public const short SecurityRevision = 1;
        public const bool SecurityClientCheck_True = true;
        public const bool SecurityClientCheck_False = false;
        public const bool SecuritySupportsLightVersion = false;
        public const string SecurityDeviceLicenseName = "";
        public const short SecurityDemoDays = 10;

        public const short ErrLizenzpruefung = 5003;
    }
}
