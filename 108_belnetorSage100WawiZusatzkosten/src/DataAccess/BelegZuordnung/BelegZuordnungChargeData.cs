/*
 * Stores and reads the batch rows of a document-assignment entry session in
 * abaTmpZusatzkostenBelegZrdngChargen, and hands batch-cost lookups and deletes on to
 * ChargenKostenDataItemData. The insert, select and update statements are built once from an empty
 * BelegZuordnungChargeItem and then reused, with the item itself as the parameter object.
 * GetSelectedChargen builds candidate rows from the batch master data without writing them. Save
 * then inserts rows whose Id is still 0 and updates the rest, and Insert writes the new identity
 * back into the item. Both write paths refuse a row whose ErfassungsId is 0.
 */
using System;
using Renlarex.Core.Data;
using System.Collections.Generic;
using belnetor.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Data;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess.BelegZuordnung
{
    public static class BelegZuordnungChargeData
    {
        /// <summary>
        /// ID and Timestamp are named in the builder's last argument; ID is instead filled from
        /// SCOPE_IDENTITY in Insert.
        /// </summary>
        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new BelegZuordnungChargeItem(), Table, null, "ID, Timestamp");

        private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new BelegZuordnungChargeItem(), Table, Clause);

        private static readonly string SelectSitzungStatement = SqlBuilder.GetSqlSelectString(new BelegZuordnungChargeItem(), Table, ClauseSitzung);

        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new BelegZuordnungChargeItem(), Table, Clause, "ID, Timestamp");

        /// <summary>
        /// Get, Update and Delete find a row by its ID alone, without the client.
        /// </summary>
        private const string Clause = "ID = @ID";

        /// <summary>
        /// A session's rows are found by entry id and client together; HatSitzungItems reuses this
        /// clause.
        /// </summary>
        private const string ClauseSitzung = "ErfassungsID = @ErfassungsID AND Mandant = @Mandant";

        private const string Table = "abaTmpZusatzkostenBelegZrdngChargen";

        private static readonly string DeleteStatement = $"DELETE FROM {Table} WHERE ID = @ID";

        public static BelegZuordnungChargeItem Get(Mandant man, int id)
        {
            var param = new { Id = id };
            return man.MainDevice.QueryFirstOrDefault<BelegZuordnungChargeItem>(SelectStatement, param);
        }

        public static IEnumerable<BelegZuordnungChargeItem> GetSitzungItems(Mandant man, int sitzung)
        {
            var param = new { ErfassungsId = sitzung, Mandant = man.Id };
            return man.MainDevice.Query<BelegZuordnungChargeItem>(SelectSitzungStatement, param);
        }

        public static void Insert(Mandant man, BelegZuordnungChargeItem item)
        {
            // A row without a session could not be found again through GetSitzungItems or the
            // session deletes, so it is refused before any SQL runs.
            if (item.ErfassungsId == 0)
                throw new ArgumentException(Resources.ErrSitzungIstLeer, nameof(item));

            // SCOPE_IDENTITY runs in the same batch, so it returns the identity created by this
            // insert and not one from a trigger or another connection; that value becomes item.Id.
            item.Id = man.MainDevice.ExecuteScalar<int>(InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
        }

        public static void Delete(Mandant man, BelegZuordnungChargeItem item) => Delete(man, item.Id);

        public static void Delete(Mandant man, int id)
        {
            var param = new { Id = id };
            man.MainDevice.Execute(DeleteStatement, param);
        }

        public static void Update(Mandant man, BelegZuordnungChargeItem item)
        {
            // Same check as Insert, so an update cannot detach a row from its session by clearing
            // ErfassungsId.
            if (item.ErfassungsId == 0)
                throw new ArgumentException(Resources.ErrSitzungIstLeer, nameof(item));

            man.MainDevice.Execute(UpdateStatement, item);
        }

        public static void Save(Mandant man, IEnumerable<BelegZuordnungChargeItem> items)
        {
            // Each item is passed to the single-item Save, so new and already stored rows can be
            // mixed in one list.
            items.ForEach(c => Save(man, c));
        }

        public static void Save(Mandant man, BelegZuordnungChargeItem item)
        {
            // Id 0 marks a row that was never stored, for example one built by GetSelectedChargen.
            // After Insert sets Id, a second Save of the same object takes the Update path.
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }

        public static bool HatSitzungItems(Mandant man, int sitzung)
        {
            // TOP (1) with a dirty read only tests whether a row exists and takes no shared locks,
            // so it does not wait on transactions writing to the session.
            const string stmt = "SELECT TOP (1) ID FROM " + Table + " WITH(Readuncommitted) WHERE " + ClauseSitzung;
            var param = new { ErfassungsId = sitzung, Mandant = man.Id };
            return man.MainDevice.Exists(stmt, param);
        }

        public static void DeleteBelegZuordnungChargen(Mandant man, int erfassungsId)
        {
            // Removes every row of the session for this client, whatever its contents.
            string clause = "Mandant=@Mandant" + " AND " + "ErfassungsID=@ErfassungsID";
            string stmt = "DELETE FROM " + Table + " WHERE " + clause;
            var param = new { Mandant = man.Id, erfassungsId };
            man.MainDevice.Execute(stmt, param);
        }

        public static void DeleteEmptyBelegZuordnungChargen(Mandant man, int erfassungsId)
        {
            // Removes the session rows that carry nothing to book: those with no cost type, or
            // with both amounts null or zero. Example: with Kostenart set, BetragGebucht NULL and
            // BetragNeu 0, the row is deleted; with BetragNeu 12.50 it is kept.
            string clause = "Mandant=@Mandant" + " AND " + "ErfassungsID=@ErfassungsID" + " AND " +
                            "(" +
                            "  (Kostenart IS NULL) " +
                            " OR" +
                            " ( (ISNULL(BetragGebucht, 0) = 0) AND (ISNULL(BetragNeu, 0) = 0) )" +
                            ")";
            string stmt = "DELETE FROM " + Table + " WHERE " + clause;
            var param = new { Mandant = man.Id, erfassungsId };
            man.MainDevice.Execute(stmt, param);
        }

        /// <summary>
        /// Builds new, unsaved session rows from ELBELORChargen. Each filter is added only when its
        /// argument is set, so with all filters empty it returns every batch of the client.
        /// </summary>
        internal static IEnumerable<BelegZuordnungChargeItem> GetSelectedChargen(Mandant man, int erfassungsId, string artikelnummer,
            int? auspraegungId, string chargeVon, string chargeBis,
            DateTime? verfallsdatumVon, DateTime? verfallsdatumBis,
            bool? chargeAktiv)
        {
            // The home currency's number of decimal places is selected into every result row as
            // BetragNks.
            var nachkomma = man.WaehrungsManager.GetEigenwaehrung().Nachkommastellen;

            // The client filter is always present, so each optional filter can be appended with a
            // leading AND.
            var where = "ELBELORChargen.Mandant=@Mandant";
            if (!string.IsNullOrEmpty(artikelnummer))
                where += " AND ELBELORChargen.Artikel=@Artikelnummer";
            if (auspraegungId != null)
                where += " AND ELBELORChargen.AuspraegungID=@AuspraegungID";
            // The batch bounds compare text, so the range follows SQL Server string ordering; for
            // example '10' sorts before '9'.
            if (!string.IsNullOrEmpty(chargeVon))
                where += " AND ELBELORChargen.Charge>=@ChargeVon";
            if (!string.IsNullOrEmpty(chargeBis))
                where += " AND ELBELORChargen.Charge<=@ChargeBis";
            // A date that DateTimeHelper.IsValidDateTime rejects drops that bound instead of
            // filtering with it.
            if (verfallsdatumVon.HasValue && DateTimeHelper.IsValidDateTime(verfallsdatumVon.Value))
                where += " AND ELBELORChargen.Verfallsdatum>=@VerfallsdatumVon";
            if (verfallsdatumBis.HasValue && DateTimeHelper.IsValidDateTime(verfallsdatumBis.Value))
                where += " AND ELBELORChargen.Verfallsdatum<=@VerfallsdatumBis";
            // The CASE gives -1 for an active batch (USER_IstInaktiv NULL or 0) and 0 for an
            // inactive one. That value is compared with chargeAktiv as converted by
            // ConversionHelper.ToDBBoolean.
            if (chargeAktiv != null)
                where += " AND (CASE ISNULL(ELBELORChargen.USER_IstInaktiv, 0) WHEN 0 THEN -1 ELSE 0 END) = @ChargeAktiv";

            // Mandant, ErfassungsID and BetragNks come from parameters, not from tables, so each
            // row arrives already tagged for this session; no ID column is selected. The cast cuts
            // Langtext to 250 characters. VariantenText is NULL for an article without a variant,
            // 'Grundartikel' for AuspraegungID 0, and otherwise the variant's display text.
            var stmt = " SELECT @Mandant AS Mandant," +
                       " @ErfassungsID AS ErfassungsID," +
                       " @BetragNks AS BetragNks ," +
                       " ELBELORChargen.Artikel AS Artikelnummer, ELBELORChargen.AuspraegungID, ELBELORChargen.Charge , ELBELORChargen.Verfallsdatum, CAST(ELBELORChargen.Langtext AS varchar(250)) AS Langtext ," +
                       " a.Matchcode AS Matchcode, a.Bezeichnung1 AS Bezeichnung1, a.Bezeichnung2 AS Bezeichnung2 ," +
                       " CASE WHEN a.Variante IS NULL THEN NULL" +
                       " ELSE" +
                       " (CASE WHEN ELBELORChargen.AuspraegungID = 0 THEN 'Grundartikel'" +
                       " ELSE" +
                       " ELBELORVariantenAnzeigeTexte.AuspraegungText" +
                       " END)" +
                       " END AS VariantenText";

            stmt += " FROM ELBELORChargen ";
            stmt += " WITH(ReadUncommitted) ";
            // The inner join keeps only batches whose article exists for the same client. The left
            // join supplies the variant display text, which stays NULL when no row matches.
            stmt +=
              " INNER JOIN ELBELORArtikel a " +
              " WITH(ReadUncommitted) " +
              " ON a.Artikelnummer = ELBELORChargen.Artikel" +
              " AND a.Mandant = ELBELORChargen.Mandant" +
              " LEFT JOIN ELBELORVariantenAnzeigeTexte ON ELBELORVariantenAnzeigeTexte.Mandant = ELBELORChargen.Mandant" +
              " AND ELBELORVariantenAnzeigeTexte.AuspraegungID = ELBELORChargen.AuspraegungID";

            stmt += " WHERE " + where;

            // Every parameter is bound even when its filter was left out; an unused one is simply
            // not referenced in the SQL.
            var param = new
            {
                Mandant = man.Id,
                erfassungsId,
                BetragNks = nachkomma,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                ChargeVon = chargeVon,
                ChargeBis = chargeBis,
                VerfallsdatumVon = verfallsdatumVon,
                VerfallsdatumBis = verfallsdatumBis,
                ChargeAktiv = ConversionHelper.ToDBBoolean(chargeAktiv)
            };

            return man.MainDevice.Query<BelegZuordnungChargeItem>(stmt, param);
        }

        /// <summary>
        /// Löscht die Chargenkosten zur übergebenen Zuordnungsart und Erfassungsart und Beleg ID und Beleg PosID 
        /// </summary>
        /// <param name="man">der aktuelle Mandant</param>
        /// <param name="zuordnungsart">Belegzuordnung/Ware im Transit</param>
        /// <param name="belegErfassungsart">die Erfassungsart des Belegkopfes</param>
        /// <param name="belId">die BelID der Zeile oder des Kopfes</param>
        /// <param name="belPosId">die BelPosID der Zeile(0 für Belegköpfe)</param>
        public static void DeleteBelegZuordnungChargenkosten(Mandant man, ZkEnum.ZusatzkostenZuordnungsarten zuordnungsart,
            Erfassungsart belegErfassungsart, int belId, int belPosId)
        {
            // Only the purchase entry type maps to booking kind EK; every other type, including
            // sales, gives VK.
            string bschlgart = "VK";
            if (belegErfassungsart == Erfassungsart.SA_Einkauf)
                bschlgart = "EK";

            // A document header is passed on as a null position, not as 0.
            var belPos = belPosId == 0 ? (int?)null : belPosId;
            ChargenKostenDataItemData.Delete(man, (int)zuordnungsart, bschlgart, belId, belPos);
        }

        /// <summary>
        /// Ermittelt die Chargenkosten zur übergebenen Zuordnungsart und Erfassungsart und Beleg ID und Beleg PosID 
        /// </summary>
        /// <param name="man">der aktuelle Mandant</param>
        /// <param name="zuordnungsart">Belegzuordnung/Ware im Transit</param>
        /// <param name="belegErfassungsart">die Erfassungsart des Belegkopfes</param>
        /// <param name="belId">die BelID der Zeile oder des Kopfes</param>
        /// <param name="belPosId">die BelPosID der Zeile(0 für Belegköpfe)</param>
        /// <returns>Eine Liste von Chargenkosten</returns>
        public static IList<ChargenKostenDataItem> GetBelegZuordnungChargenkosten(Mandant man, ZkEnum.ZusatzkostenZuordnungsarten zuordnungsart,
            Erfassungsart belegErfassungsart, int belId, int belPosId)
        {
            // Same mapping as in DeleteBelegZuordnungChargenkosten, so reading and deleting
            // address the same batch cost rows for a document.
            string bschlgart = "VK";
            if (belegErfassungsart == Erfassungsart.SA_Einkauf)
                bschlgart = "EK";

            var belPos = belPosId == 0 ? (int?)null : belPosId;
            var chargenKosten = ChargenKostenDataItemData.GetList(man, (int)zuordnungsart, bschlgart, belId, belPos);

            return chargenKosten;
        }
    }
}
