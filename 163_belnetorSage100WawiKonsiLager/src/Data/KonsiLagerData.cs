// Own data access of the Konsilager module (storage places, movement types, the Konsi bookings per position in abaKonsiLagerplatzBuchung), written from its callers.
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.KonsiLager.Data
{
    /// <summary>
    /// Runs small queries on storage places, movement types, article places and the Konsi booking
    /// rows of each position. Each query is scoped to the Mandant's Id and runs on its MainDevice.
    /// </summary>
    public static class KonsiLagerData
    {
        /// <summary>
        /// Returns null when no place with that PlatzID exists for the client.
        /// </summary>
        public static string GetLagerplatzKurzbezeichnung(Mandant man, int platzId) =>
            man.MainDevice.QueryFirstOrDefault<string>("select Kurzbezeichnung from ELBELORLagerplaetze where Mandant = @man and PlatzID = @platzId",
                new { man = man.Id, platzId });

        /// <summary>
        /// A missing movement type or a null Bestandswirkung reads as 0.
        /// </summary>
        public static short GetLagerbewegungsartWirkung(Mandant man, string bewegungsart) =>
            man.MainDevice.QueryFirstOrDefault<short?>("select Bestandswirkung from ELBELORLagerbewegungsarten where Mandant = @man and Bewegungsart = @bewegungsart",
                new { man = man.Id, bewegungsart }) ?? 0;

        /// <summary>
        /// Returns null when the booking id is not found.
        /// </summary>
        public static string GetLagerbuchungBewegungsart(Mandant man, int buchungsId) =>
            man.MainDevice.QueryFirstOrDefault<string>("select Bewegungsart from ELBELORLagerplatzbuchungen where Mandant = @man and BuchungsID = @buchungsId",
                new { man = man.Id, buchungsId });

        /// <summary>
        /// Returns 0 when the article has no row or no PlatzID, the same value
        /// HatBelegKonsilagerplatz treats as no place.
        /// </summary>
        public static int GetArtikelLagerplatz(Mandant man, string artikelNr) =>
            man.MainDevice.QueryFirstOrDefault<int?>("select PlatzID from ELBELORArtikel where Mandant = @man and Artikelnummer = @artikelNr",
                new { man = man.Id, artikelNr }) ?? 0;

        /// <summary>
        /// Returns the booking ids of one position, part-list row and capture kind in ascending
        /// order, or an empty list when there are none. The enum is compared as its int value.
        /// </summary>
        public static List<int> GetKonsiLagerplatzBuchungenList(Mandant man, int belPosId, int belPosStId, Erfassungsart erfassungsart) =>
            man.MainDevice.Query<int>("select BuchungsId from abaKonsiLagerplatzBuchung where Mandant = @man and BelPosId = @belPosId and BelPosStId = @belPosStId and Erfassungsart = @erfassungsart order by BuchungsId",
                new { man = man.Id, belPosId, belPosStId, erfassungsart = (int)erfassungsart }).ToList();

        /// <summary>
        /// Rows are keyed by client, position, part-list row, capture kind and booking id. An
        /// existing row gets the new LagerplatzId, and otherwise a row is inserted.
        /// </summary>
        public static void UpsertKonsiLagerplatzBuchung(Mandant man, int belPosId, int lagerplatzId, Erfassungsart erfassungsart, int belPosStId, int buchungsId)
        {
            var p = new { man = man.Id, belPosId, lagerplatzId, erfassungsart = (int)erfassungsart, belPosStId, buchungsId };
            // Execute returns the number of rows affected. A result of 0 means no row exists yet,
            // so the insert follows as a separate statement.
            if (man.MainDevice.Execute("update abaKonsiLagerplatzBuchung set LagerplatzId = @lagerplatzId where Mandant = @man and BelPosId = @belPosId and BelPosStId = @belPosStId and Erfassungsart = @erfassungsart and BuchungsId = @buchungsId", p) == 0)
                man.MainDevice.Execute("insert into abaKonsiLagerplatzBuchung (Mandant, BelPosId, BelPosStId, Erfassungsart, LagerplatzId, BuchungsId) values (@man, @belPosId, @belPosStId, @erfassungsart, @lagerplatzId, @buchungsId)", p);
        }

        /// <summary>
        /// Only the row with that booking id is removed, so the position's other bookings stay.
        /// </summary>
        public static void DeleteKonsiLagerplatzBuchungId(Mandant man, int belPosId, int belPosStId, Erfassungsart erfassungsart, int buchungsId) =>
            man.MainDevice.Execute("delete from abaKonsiLagerplatzBuchung where Mandant = @man and BelPosId = @belPosId and BelPosStId = @belPosStId and Erfassungsart = @erfassungsart and BuchungsId = @buchungsId",
                new { man = man.Id, belPosId, belPosStId, erfassungsart = (int)erfassungsart, buchungsId });
    }
}
