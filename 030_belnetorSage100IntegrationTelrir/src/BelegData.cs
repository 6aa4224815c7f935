/*
 * Looks up purchase or sales documents (Belege) through Dapper queries on the mandant's main
 * device. GetBelegeNotTransformed returns saved documents of one Belegkennzeichen that no document
 * of a destination Belegkennzeichen references yet. BelegExists checks whether one BelId is
 * present. Both read the Einkauf table for Erfassungsart.Einkauf and the Verkauf table for any
 * other Erfassungsart.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel;

public class BelegData
{
    /// <summary>
    ///     Get BelegIDs of Beleg not transformed to spezific belegkennzeichen (souceBeleg/belegtyp)
    /// </summary>
    /// <param name="man">Mandant</param>
    /// <param name="manId">Id of Mandant</param>
    /// <param name="erfassungsart">Erfassungart of source document</param>
    /// <param name="kennzeichenSource">Belegkennzeichen of source document for filter</param>
    /// <param name="kennzeichenDestination">Belegkennzeichen of destination document for filter</param>
    public static List<BelegItem> GetBelegeNotTransformed(Mandant man, short manId, Erfassungsart erfassungsart, string kennzeichenSource, string kennzeichenDestination, string appendClause = "")
    {
        var source = erfassungsart == Erfassungsart.Einkauf ? "KHKEKBelege" : "KHKVKBelege";
            
        // A source row qualifies when its SaveStatus is 2 (null counts as 0) and no row of the
        // same Mandant has a ReferenzBelID equal to its BelID and the destination
        // Belegkennzeichen; for example, a row with BelID 10 drops out once any destination row
        // points at 10.
        var sqlBelegSelect = $"select BelID, VorID, A0Empfaenger from {source} b with (readuncommitted) where b.Mandant = @Mandant and b.Belegkennzeichen = @BelegkennzeichenSource and isnull(b.SaveStatus, 0) = 2 and not exists (select 1 from {source} r with (readuncommitted) where r.Mandant = b.Mandant and r.ReferenzBelID = b.BelID and r.Belegkennzeichen = @BelegkennzeichenDestination)";

        // The clause is added after the closing parenthesis of the not-exists filter, so it must
        // be a bare condition on the outer alias b.
        if (!string.IsNullOrWhiteSpace(appendClause))
            sqlBelegSelect += " and " + appendClause;

        // The Mandant filter uses manId, not man.Id; man only supplies the device.
        var prArgs = new
        {
            Mandant = manId,
            BelegkennzeichenSource = kennzeichenSource,
            BelegkennzeichenDestination = kennzeichenDestination
        };

        var belege = GenericDeviceDapper.Query<BelegItem>((GenericDevice) man.MainDevice, sqlBelegSelect, prArgs).ToList();
        return belege;
    }

    public static bool BelegExists(Mandant man, Erfassungsart erfassungsart, int belId)
    {
        var source = erfassungsart == Erfassungsart.Einkauf ? "KHKEKBelege" : "KHKVKBelege";
            
        var sqlBelegSelect = $"select 1 from {source} with (readuncommitted) where Mandant = @Id and BelId = @belId";
        var args = new
        {
            Id = man.Id,
            belId
        };

        // True when the select returns a row for this Mandant and BelId.
        return GenericDeviceDapper.ExecuteScalar<bool>((GenericDevice) man.MainDevice, sqlBelegSelect, args);
    }
}
