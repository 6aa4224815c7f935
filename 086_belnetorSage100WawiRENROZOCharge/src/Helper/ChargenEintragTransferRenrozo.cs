using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
  /// <summary>
  /// Carries the external batch number beside the standard transfer fields, so a single query row
  /// maps onto one object.
  /// </summary>
  public class ChargenEintragTransferRenrozo : ChargenEintragTransfer
  {
    public ChargenEintragTransferRenrozo() : base()
    {
    }

    public string ChargeExtern { get; set; }

    /// <summary>
    /// Copies into a plain base instance and adds the external number as a GARRITIX string property.
    /// GARRITIXProperties is the same reference, so writing the key also changes this object's
    /// properties.
    /// </summary>
    public ChargenEintragTransfer ToChargenEintragTransfer()
    {
      var cet = new ChargenEintragTransfer()
      {
        Charge = base.Charge,
        Menge = base.Menge,
        BestandsHandle = base.BestandsHandle,
        Bestand = base.Bestand,
        Lagermengeneinheit = base.Lagermengeneinheit,
        Langtext = base.Langtext,
        Verfallsdatum = base.Verfallsdatum,
        GARRITIXProperties = base.GARRITIXProperties
      };

      cet.GARRITIXProperties.StringValues["belnetorChargeExtern"] = ChargeExtern;

      return cet;
    }
  }
}
