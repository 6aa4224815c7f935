/*
 * Constants identifying the scale module to the licensing layer: application name, revision,
 * license flags and the device-count license name.
 */
namespace belnetor.Waage.Core;

public static class SecurityParameter
{

    public const string SecurityAppNameWaage = "WaageAnbindung";
     
    public const short SecurityAppRevision = 2;
    public const bool SecurityAppSupportsLightVersion = true;
    public const bool SecurityAppClientLic = false;

    public const string SecurityDeviceLicenseName = "Anzahl der Waage";

    public enum SecurityApps : short
    {
        None = 0,
        Waage = 36
    }
}
