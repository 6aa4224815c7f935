/*
 * Holds fixed security settings for the Verleihung application: its numeric id, name, revision,
 * and flags for client and light support.
 */
namespace belnetor.Sage100.Wawi.Verleihung
{
    public class ConstantsVerleihung
    {
        public struct Security
        {
            public const short APP_VERLEIHUNG = 8;
            public const string APP_NAME_VERLEIHUNG = "Verleihung";
            public const short APP_REVISION = 2;
            public const bool SUPPORTS_CLIENT = false;
            public const bool SUPPORTS_LIGHT = true;
        }
    }
}
