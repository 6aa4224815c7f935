/*
 * Reads and writes special discount rows through Dapper on the caller's connection and
 * transaction. The short Get picks rows by price list and an account range. The long Get reuses
 * the special price filter and ordering from SonderpreiseData.Where, so discounts match a line
 * exactly as prices do: the highest quantity step comes first, then the latest start date. Save
 * replaces rows by deleting and then inserting.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.ErwKundLiefPflege.ErwPreiserfassung
{
    /// <summary>
    /// Reads and saves the special discounts (abaErwPreiserfassungSonderrabatte).
    /// </summary>
    public static class SonderrabatteData
    {
        /// <summary>The special discounts of the accounts kundeVon..kundeBis taken over from a discount list.</summary>
        public static IEnumerable<SonderrabatteItem> Get(IDbConnection connection, IDbTransaction transaction, short mandant,
            int preislisteId, string kundeVon, string kundeBis)
            => connection.Query<SonderrabatteItem>("SELECT * FROM abaErwPreiserfassungSonderrabatte WHERE Mandant = @mandant AND PreislisteID = @preislisteId AND Kto BETWEEN @kundeVon AND @kundeBis",
                new {mandant, preislisteId, kundeVon, kundeBis}, transaction);

        /// <summary>The special discounts valid for a line, best first (same rules as the special prices).</summary>
        public static IEnumerable<SonderrabatteItem> Get(IDbConnection connection, IDbTransaction transaction, short mandant,
            short eingabePreis, int preislisteId, string artikelnummer, int auspraegungId, decimal mengeBasis, int kalenderwoche,
            DateTime datum, string kto, short erfassungsart, string artikelgruppe, string hauptartikelgruppe,
            string vaterartikelgruppe, decimal umrechnungsfaktorVK, decimal umrechnungsfaktorVPVK, decimal umrechnungsfaktorEK,
            string mengeneinheit)
            => connection.Query<SonderrabatteItem>("SELECT * FROM abaErwPreiserfassungSonderrabatte" + SonderpreiseData.Where,
                new {mandant, eingabePreis, preislisteId, artikelnummer, auspraegungId, mengeBasis, kalenderwoche, datum, kto}, transaction);

        /// <summary>Writes new and changed special discounts (by Mandant and ID).</summary>
        public static void Save(IDbConnection connection, IDbTransaction transaction, IEnumerable<SonderrabatteItem> items)
        {
            // Dapper runs this command once for each item in the sequence, removing any row with
            // the same Mandant and ID. For an item new to the table, nothing is deleted.
            connection.Execute("DELETE FROM abaErwPreiserfassungSonderrabatte WHERE Mandant = @Mandant AND ID = @ID", items, transaction);
            // Each item is inserted again under its own ID, so a change is stored as delete plus
            // insert. The command must follow the delete, or an existing ID would be inserted
            // twice. Both commands run in the caller's transaction, so undoing a partial save is
            // the caller's rollback.
            connection.Execute(@"INSERT INTO abaErwPreiserfassungSonderrabatte (Mandant, ID, Kto, Artikelnummer, AuspraegungID, PreislisteID, DatumVon, DatumBis,
                KalenderwocheVon, KalenderwocheBis, AbMengeBasis, Rabatt) VALUES (@Mandant, @ID, @Kto, @Artikelnummer, @AuspraegungID, @PreislisteID,
                @DatumVon, @DatumBis, @KalenderwocheVon, @KalenderwocheBis, @AbMengeBasis, @Rabatt)", items, transaction);
        }
    }
}
