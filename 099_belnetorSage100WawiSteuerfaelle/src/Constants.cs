/*
 * Holds fixed registration values: a display name, a numeric app id and a revision, plus two
 * support flags that are both false.
 */
namespace belnetor.Sage100.Wawi.Steuerfaelle
{
    public class Constants
    {
        public struct Security
        {
            public const string SteuerfaelleErweitertAppName = "erweiterte Steuerfälle";
            public const short SteuerfaelleErweitertAppId = 94;
            public const short SteuerfaelleErweitertRevision = 2;
            public const bool SUPPORTS_CLIENT = false;
            public const bool SUPPORTS_LIGHT = false;
        }
    }
}
