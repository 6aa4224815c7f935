/*
 * Holds the fixed app id, name, revision and two support flags that AppLibrarySecurity passes
 * unchanged to Security.LicenseEdit.
 */
namespace belnetor.Sage100.Pelriro.Zahlungsavis.RealTimeData
{
  public class Constants
  {
    public struct Security
    {
      public const string ZahlungsavisAppName = "Buchungsassistent";
      public const short ZahlungsavisAppId = 91;
      public const short ZahlungsavisRevision = 2;
      public const bool SUPPORTS_CLIENT = false;
      public const bool SUPPORTS_LIGHT = false;
    }
  }
}
