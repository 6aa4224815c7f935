/*
 * Helpers for production-order documents and positions. One selects the positions whose resource
 * type is "MA". One returns the process position handle, falling back to the new handle when it is
 * 0. One reads the charge from USER_ChargePalVorlage, giving "" when the field is missing or
 * reading fails.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Integration.Reservierung;

public static class Extensions
{
    public static List<BelegPosition> BelegPositioneneWithReservierung(this Beleg faBeleg)
    {
        return faBeleg.Positionen.Where(x => x.RessourceTyp == "MA").ToList();
    }
    public static int GetVorPosIdOrVorPosIdNew(this Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
    {
        return belPos.VorgangspositionsHandle == 0 ? belPos.VorgangspositionsHandleNew : belPos.VorgangspositionsHandle;
    }
    public static string Charge2Produce(this Beleg faBeleg)
    {
        if (!faBeleg.UserDefinedFields.Contains("USER_ChargePalVorlage")) return "";
        try
        {
            return ConversionHelper.ToString(faBeleg.UserDefinedFields["USER_ChargePalVorlage"].Value);
        }
        catch (System.Exception)
        {
            return "";
        }
    }
}
