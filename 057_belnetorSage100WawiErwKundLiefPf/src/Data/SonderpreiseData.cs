using System;
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.ErwKundLiefPflege.ErwPreiserfassung
{
    /// <summary>
    /// Reads and saves the special prices (abaErwPreiserfassungSonderpreise).
    /// </summary>
    public static class SonderpreiseData
    {
        // valid for the article, variant, date, calendar week and quantity; with entry by price list (1) only the
        // rows taken over from the line's price list; the highest quantity step and latest start first
        internal const string Where = @" WHERE Mandant = @mandant AND Kto = @kto AND Artikelnummer = @artikelnummer AND AuspraegungID = @auspraegungId
            AND (@eingabePreis <> 1 OR PreislisteID = @preislisteId)
            AND (DatumVon IS NULL OR DatumVon <= @datum) AND (DatumBis IS NULL OR DatumBis >= @datum)
            AND (KalenderwocheVon IS NULL OR KalenderwocheVon <= @kalenderwoche) AND (KalenderwocheBis IS NULL OR KalenderwocheBis >= @kalenderwoche)
            AND ISNULL(AbMengeBasis, 0) <= @mengeBasis
            ORDER BY AbMengeBasis DESC, DatumVon DESC";

        /// <summary>The special prices of the accounts kundeVon..kundeBis taken over from a price list.</summary>
        public static IEnumerable<SonderpreiseItem> Get(IDbConnection connection, IDbTransaction transaction, short mandant,
            int preislisteId, string kundeVon, string kundeBis)
            => connection.Query<SonderpreiseItem>("SELECT * FROM abaErwPreiserfassungSonderpreise WHERE Mandant = @mandant AND PreislisteID = @preislisteId AND Kto BETWEEN @kundeVon AND @kundeBis",
                new {mandant, preislisteId, kundeVon, kundeBis}, transaction);

        /// <summary>The special prices valid for a line, best first.</summary>
        public static IEnumerable<SonderpreiseItem> Get(IDbConnection connection, IDbTransaction transaction, short mandant,
            short eingabePreis, int preislisteId, string artikelnummer, int auspraegungId, decimal mengeBasis, int kalenderwoche,
            DateTime datum, string kto, short erfassungsart, string artikelgruppe, string hauptartikelgruppe,
            string vaterartikelgruppe, decimal umrechnungsfaktorVK, decimal umrechnungsfaktorVPVK, decimal umrechnungsfaktorEK,
            string mengeneinheit)
        {
            var items = connection.Query<SonderpreiseItem>("SELECT * FROM abaErwPreiserfassungSonderpreise" + Where,
                new {mandant, eingabePreis, preislisteId, artikelnummer, auspraegungId, mengeBasis, kalenderwoche, datum, kto}, transaction).AsList();
            foreach (var item in items)
            {
                item.UmrechnungsfaktorVK = umrechnungsfaktorVK;
                item.UmrechnungsfaktorVPVK = umrechnungsfaktorVPVK;
                item.UmrechnungsfaktorEK = umrechnungsfaktorEK;
            }
            return items;
        }

        /// <summary>Writes new and changed special prices (by Mandant and ID).</summary>
        public static void Save(IDbConnection connection, IDbTransaction transaction, IEnumerable<SonderpreiseItem> items)
        {
            connection.Execute("DELETE FROM abaErwPreiserfassungSonderpreise WHERE Mandant = @Mandant AND ID = @ID", items, transaction);
            connection.Execute(@"INSERT INTO abaErwPreiserfassungSonderpreise (Mandant, ID, Kto, Artikelnummer, AuspraegungID, PreislisteID, DatumVon, DatumBis,
                KalenderwocheVon, KalenderwocheBis, AbMengeBasis, Einzelpreis, EinzelpreisListe, MengeArt, Referenz) VALUES (@Mandant, @ID, @Kto, @Artikelnummer,
                @AuspraegungID, @PreislisteID, @DatumVon, @DatumBis, @KalenderwocheVon, @KalenderwocheBis, @AbMengeBasis, @Einzelpreis, @EinzelpreisListe, @MengeArt, @Referenz)",
                items, transaction);
        }
    }
}
