using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
  /// <summary>
  /// Lookups of lot quantities booked on follow-up purchase documents, scoped to the current client
  /// (Mandant).
  /// </summary>
  public static class BelegData
  {
    /// <summary>
    /// Gibt alle zu einen Nachfolgebeleg gebuchten Chargen zurück
    /// </summary>
    /// <param name="mandant">aktueller Mandant</param>
    /// <param name="vorPosId">VorposId des to bookings</param>
    /// <param name="belegkennzeichen">Belegkennzeichen des Zielbelegs</param>
    /// <returns>Liste aller Chargen für den Nachfolgebelegs</returns>
    public static List<ChargenEintrag> GetChargen(Mandant mandant, int vorPosId, string belegkennzeichen)
    {
      // Quantities are summed per lot, so one lot booked on several positions of the target
      // documents appears once with its total quantity.
      const string sql = @"select bpc.Charge, sum(bpc.Menge) as Menge
                                 from KHKEKBelegePositionenChargen bpc
                                 inner join KHKEKBelegePositionen bp on bp.Mandant = bpc.Mandant and bp.BelPosID = bpc.BelPosId
                                 inner join KHKEKBelege b on b.Mandant = bp.Mandant and b.BelID = bp.BelID 
                                 where bpc.Mandant = @Mandant and bp.VorPosID = @vorPosId and b.Belegkennzeichen = @belegkennzeichen
                                 group by bpc.Charge";

      // Returns an empty list when no position refers to the given VorPosID with that document
      // code; it never returns null.
      return mandant.MainDevice.Query<ChargenEintrag>(sql, new { Mandant = mandant.Id, vorPosId, belegkennzeichen }).ToList();
    } 
  }
}
