namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
  using belnetor.Mde;
  using Renlarex.Core.Tools;
  using Renlarex.OfficeLine.Engine;

  public partial class SeriennummerCreator
  {
    /// <summary>
    /// The cached number of the capture's article, variant, external number and expiry day; a new key starts with
    /// the number the capture carries.
    /// </summary>
    private SeriennummerKey GetSeriennummerKey(Mandant mandant, MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzSn posRefSn)
    {
      var key = SeriennummerKey.GetKey(posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, posRefSn.SerienNrExtern, posRefSn.Verfallsdatum);
      if (!SeriennummernKeys.TryGetValue(key, out var snKey))
        SeriennummernKeys.Add(key, snKey = new SeriennummerKey { Artikelnummer = posRef.Parent.Artikelnummer, AuspraegungId = posRef.Parent.AuspraegungID, SerienNrExtern = posRefSn.SerienNrExtern, Seriennummer = ConversionHelper.ToString(posRefSn.Seriennummer) });
      return snKey;
    }
  }
}
