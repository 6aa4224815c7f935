namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
  using belnetor.Mde;
  using Renlarex.Core.Tools;
  using Renlarex.OfficeLine.Engine;

  public partial class ChargeCreator
  {
    /// <summary>
    /// The cached batch of the capture's article, variant, external batch and expiry day; a new key starts with the
    /// batch the capture carries.
    /// </summary>
    private ChargeKey GetChargeKey(Mandant mandant, MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzCh posRefCh)
    {
      var key = ChargeKey.GetKey(posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, posRefCh.ChargeExtern, posRefCh.Verfallsdatum);
      if (!ChargenKeys.TryGetValue(key, out var chargeKey))
        ChargenKeys.Add(key, chargeKey = new ChargeKey { Artikelnummer = posRef.Parent.Artikelnummer, AuspraegungId = posRef.Parent.AuspraegungID, ChargeExtern = posRefCh.ChargeExtern, Charge = ConversionHelper.ToString(posRefCh.Charge) });
      return chargeKey;
    }
  }
}
