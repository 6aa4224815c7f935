/*
 * Holds fixed numbers for the RealTimeData code: four integer codes and the identity and support
 * flags of the Ladungsträgerkonten application.
 */
using Renlarex.OfficeLine.Shared.RealTimeData;
using System.Security.Cryptography;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData
{
    public static class Constants
    {
        public const int
            Drucker = 3901,
            Lagerplatz = 3902,
            Bericht = 3903,
            Waage = 3904;

        /// <summary>
        /// APP_LADUNGSTRAEGER and APP_REVISION are short, not int, so they fit where a short is
        /// expected without a cast.
        /// </summary>
        public struct Security_Ladungstraeger
        {
            public const short APP_LADUNGSTRAEGER = 66;
            public const string APP_NAME_LADUNGSTRAEGER = "Ladungsträgerkonten";
            public const short APP_REVISION = 2;
            public const bool SUPPORTS_CLIENT = false;
            public const bool SUPPORTS_LIGHT = true;
        }
    }
}
