/*
 * Loads the tracking history of one shipping unit and year as VersandeinheitTrackingItem objects,
 * using one SQL query mapped through the client's main device.
 */
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Data
{
  public static class PalettenTrackingData
  {
    public static IEnumerable<VersandeinheitTrackingItem> GetVersandeinheitTracking(Mandant man, long versandeinheit, short belegjahr)
    {
      // Each event needs a known event type and a tracking pallet row. The causer type and pallet
      // positions are optional LEFT JOINs. Because Versandeinheit, Belegjahr, StID, quantity and
      // unit are selected from the position table, an event without positions returns those
      // columns as NULL.
      string sql = @"select te.TrackingID, te.Datum, te.AppDatum, te.Benutzer, tpp.Versandeinheit, tpp.Belegjahr, tpp.StID , tpp.Artikelnummer , te.EventTypDetaliert , te.LagerWirkung , te.EventTyp, tet.Bezeichnung AS EventBezeichnung, tet.EventHauptIdBezeichnung, tet.EventDetailiertIdBezeichnung , te.EventHauptId, te.EventDetailiertId , te.VerursacherTyp, te.VerursacherTypDetaliert, te.VerursacherHauptId, te.VerursacherMaschineId, vtet.Bezeichnung AS VerursacherBezeichnung , tpp.Menge, tpp.Mengeneinheit from abaTrackingEventTyp tet with (readuncommitted) inner join abaTrackingEvent te with (readuncommitted)     on te.EventTyp = tet.TrackingEventTyp left join abaTrackingEventTyp vtet with (readuncommitted)     on vtet.TrackingEventTyp = te.VerursacherTyp inner join abaTrackingPaletten tp with (readuncommitted)     on tp.Mandant = te.Mandant     and tp.TrackingID = te.TrackingID left join abaTrackingPalettenPos tpp with (readuncommitted)     on tp.Mandant = tpp.Mandant     and tp.TrackingID = tpp.TrackingID     and tp.Versandeinheit = tpp.Versandeinheit     and tp.Belegjahr = tpp.Belegjahr";

      // The filter is on the tracking pallet table rather than on positions, so position-less
      // events stay in the result.
      sql += @" WHERE tp.Mandant = @Mandant";
      sql += @" AND tp.Versandeinheit = @Versandeinheit";
      sql += @" AND tp.Belegjahr = @Belegjahr";

      var dynParameters = new
      {
        Mandant = man.Id,
        Versandeinheit = versandeinheit,
        Belegjahr = belegjahr
      };

      var items = man.MainDevice.Query<VersandeinheitTrackingItem>(sql, dynParameters).ToList();

      return items;
    }
  }
}
