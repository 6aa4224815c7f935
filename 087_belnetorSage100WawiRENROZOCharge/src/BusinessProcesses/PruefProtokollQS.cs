/*
 * Supplies the rows for a quality-inspection report on one sales or purchase document. GetData
 * reads the document kind and document ID from the custom parameters and picks one of two SQL
 * texts. It runs that text against the tenant's main device and copies each result record into a
 * Row appended to the incoming row set. The two query builders return statements with the same
 * column aliases and join chain, and differ only in the document tables they read and in where
 * Lieferschein and the quantity decimals come from. Prepare and ValidateResult do nothing, so all
 * work happens in GetData, which logs errors without rethrowing them.
 */
using System;
using System.Data;

using Renlarex.Shared.RealTimeData;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;

using Renlarex.Core.Tools;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Data.Entities;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.BusinessProcesses
{
    /// <summary>
    /// Holds no fields, so each GetData call works only from CustomParameters, Mandant and the row
    /// set it is given.
    /// </summary>
    public class PruefProtokollQS : BusinessProcessBase
    {
        protected override string Name
        {
            // The returned text matches the class name.
            get { return "PruefProtokollQS"; }
        }

        /// <summary>
        /// Fills and returns the same rows instance that was passed in, appending one row per query
        /// record and leaving the caller's column definitions as they are. If an exception occurs,
        /// the rows appended before the failure stay in the returned set.
        /// </summary>
        protected override Renlarex.Shared.RealTimeData.Common.RowSet GetData(Renlarex.Shared.RealTimeData.Common.RowSet rows)
        {
            Renlarex.Shared.RealTimeData.Common.RowSet result = new Renlarex.Shared.RealTimeData.Common.RowSet();
            result.Columns = rows.Columns;

            try
            {
                // Only the values 4000 and 4100 are recognised below; this value decides which set
                // of document tables is queried.
                int erfassungsart = ConversionHelper.ToInt32(this.CustomParameters.TryGetItem("rpErfassungsart").Value);
                // Becomes @BelID, which together with @Mandant limits the query to a single
                // document header of the current tenant.
                int belID = ConversionHelper.ToInt32(this.CustomParameters.TryGetItem("rpBelID").Value);
                
                // Stays empty when the document kind matches neither constant.
                string recordsource = string.Empty;

                const int olBelegtypVerkauf = 4000;
                const int olBelegtypEinkauf = 4100;

                // 4000 chooses the sales tables (KHKVK…) and 4100 the purchase tables (KHKEK…);
                // any other value runs neither builder.
                if (erfassungsart == olBelegtypVerkauf)
                {
                    recordsource = GetVerkaufRecordsource();
                }
                else if (erfassungsart == olBelegtypEinkauf)
                {
                    recordsource = GetEinkaufRecordsource();
                }
                    
                // Logs the full SQL text at verbose level; the parameter values are not part of
                // it.
                TraceLog.LogVerbose(recordsource);

                // The property names feed the @-parameters of the SQL. mandant and belId filter
                // the header, and the three olUserType values are compared with
                // abaAnalysenmerkmale.Type to pick the typed column for Sollwert and both
                // tolerances. For example, a characteristic of Type 10 takes SollwertText, and
                // Type 5 takes SollwertNum converted with style 2.
                var readerParameter = new
                {
                    mandant = this.Mandant.Id,
                    belId = belID,
                    olUserTypeDate = 8,
                    olUserTypeString = 10,
                    olUserTypeCur = 5,
                };

                // The using has no braces, so it covers the whole while loop; the reader is
                // disposed when the loop ends or an exception leaves it.
                using (IDataReader reader = GenericDeviceDapper.ExecuteReader(this.Mandant.MainDevice, recordsource, readerParameter))

                while (reader.Read())
                {
                    // Each record becomes one Row whose field names equal the query's column
                    // aliases. reader[...] looks columns up by name, so renaming an alias in
                    // either query means changing the matching line here.
                    Row row = new Row();
                    row.Fill("BelID", ConversionHelper.ToInt32(reader["BelID"]));
                    row.Fill("Belegart", ConversionHelper.ToString(reader["Belegart"]));
                    row.Fill("Belegjahr", ConversionHelper.ToInt16(reader["Belegjahr"]));
                    row.Fill("Belegnummer", ConversionHelper.ToInt32(reader["Belegnummer"]));
                    row.Fill("Belegdatum", ConversionHelper.ToDateTime(reader["Belegdatum"]));
                    row.Fill("A0Empfaenger", ConversionHelper.ToString(reader["A0Empfaenger"]));
                    row.Fill("A0Matchcode", ConversionHelper.ToString(reader["A0Matchcode"]));
                    row.Fill("Lieferschein", ConversionHelper.ToString(reader["Lieferschein"]));
                    row.Fill("Bearbeiter", ConversionHelper.ToString(reader["Bearbeiter"]));
                    // VorID comes from the inner join on the process table, so a header without a
                    // process row produces no records at all.
                    row.Fill("VorID", ConversionHelper.ToInt32(reader["VorID"]));
                    row.Fill("BelPosID", ConversionHelper.ToInt32(reader["BelPosID"]));
                    row.Fill("Artikelnummer", ConversionHelper.ToString(reader["Artikelnummer"]));
                    row.Fill("AuspraegungID", ConversionHelper.ToInt32(reader["AuspraegungID"]));
                    row.Fill("Bezeichnung1", ConversionHelper.ToString(reader["Bezeichnung1"]));
                    row.Fill("Bezeichnung2", ConversionHelper.ToString(reader["Bezeichnung2"]));
                    // Because the batch table is left-joined, Charge is null for a position
                    // without batch rows, and Menge then falls back to the position quantity
                    // through ISNULL.
                    row.Fill("Charge", ConversionHelper.ToString(reader["Charge"]));
                    row.Fill("Menge", ConversionHelper.ToDecimal(reader["Menge"]));
                    row.Fill("Mengeneinheit", ConversionHelper.ToString(reader["Mengeneinheit"]));
                    // Taken from MengeVKNKS in the sales query and MengeEKNKS in the purchase
                    // query.
                    row.Fill("MengeNks", ConversionHelper.ToInt16(reader["MengeNks"]));
                    // This field and the ones down to ToleranzAbsolutMax come from left joins, so
                    // they are null in the record when the article variant has no active
                    // characteristic; how such nulls come out is up to ConversionHelper.
                    row.Fill("MerkmalID", ConversionHelper.ToInt32(reader["MerkmalID"]));
                    row.Fill("Bezeichnung", ConversionHelper.ToString(reader["Bezeichnung"]));
                    row.Fill("Nks", ConversionHelper.ToInt16(reader["Nks"]));
                    // Sollwert and both tolerances already arrive as text, because the SQL
                    // converts every typed source column to VARCHAR(MAX); that is why they are
                    // read with ToString whatever the characteristic's type.
                    row.Fill("Sollwert", ConversionHelper.ToString(reader["Sollwert"]));
                    row.Fill("ToleranzAbsolutMin", ConversionHelper.ToString(reader["ToleranzAbsolutMin"]));
                    row.Fill("ToleranzAbsolutMax", ConversionHelper.ToString(reader["ToleranzAbsolutMax"]));
                    // Variante is null when no display text exists for the position's
                    // AuspraegungID.
                    row.Fill("Variante", ConversionHelper.ToString(reader["Variante"]));

                    // Added to the incoming rows, not to a separate set.
                    rows.Add(row);
                }

                return rows;
            }
            catch (Exception ex)
            {
                // Any failure, from the parameter lookup through execution to a conversion, is
                // only logged. The exception is not rethrown, and the caller receives whatever
                // rows were appended before it.
                TraceLog.LogException(ex);
                
                return rows;
            }
        }

        /// <summary>
        /// Performs no setup; GetData needs nothing prepared beforehand.
        /// </summary>
        protected override void Prepare()
        {
            return;
        }

        /// <summary>
        /// Accepts every result unchanged.
        /// </summary>
        protected override void ValidateResult(Renlarex.Shared.RealTimeData.Core.BusinessProcessResult result)
        {
            return;
        }

        /// <summary>
        /// Builds the sales query. The record grain is: header, then its process row (inner join),
        /// then positions of PosType 1 (inner join), then batch rows (left join), then articles
        /// flagged USER_MitQSPruefung = -1 (inner join), then the article variant's active
        /// characteristics (left join). A position split into batches of 4 and 6 with three active
        /// characteristics therefore yields 2 × 3 = 6 records, each carrying its batch quantity. A
        /// position with no batch and no characteristic yields one record with its own quantity.
        /// </summary>
        private string GetVerkaufRecordsource()
        {
            // NULL AS Lieferschein keeps the column list equal to the purchase query.
            // ISNULL(USER_MitQSPruefung, 0) = -1 drops articles whose flag is null or any other
            // value. When the characteristic master row is missing or inactive, Type is null, so
            // the CASE matches no WHEN and falls to ELSE, taking the untyped column. The
            // ReadUnCommitted hint on every table reads without waiting for locks and can return
            // changes that are not yet committed.
            string sRecordsource = "SELECT KHKVKBelege.BelID, KHKVKBelege.Belegart, KHKVKBelege.Belegjahr, KHKVKBelege.Belegnummer, KHKVKBelege.Belegdatum, KHKVKBelege.A0Empfaenger, KHKVKBelege.A0Matchcode, NULL AS Lieferschein, KHKVKBelege.Bearbeiter, KHKVKBelegeVorgaenge.VorID, KHKVKBelegePositionen.BelPosID, KHKVKBelegePositionen.Artikelnummer, KHKVKBelegePositionen.AuspraegungID, KHKVKBelegePositionen.Bezeichnung1, KHKVKBelegePositionen.Bezeichnung2, KHKVKBelegePositionenChargen.Charge, ISNULL(KHKVKBelegePositionenChargen.Menge, KHKVKBelegePositionen.Menge) AS Menge, KHKVKBelegePositionen.Mengeneinheit, KHKVKBelegePositionen.MengeVKNKS AS MengeNks, " +
                                    "abaArtikelAnalysenMerkmale.MerkmalID, "+
                                    "(SELECT CASE (abaAnalysenmerkmale.Type)    WHEN @olUserTypeDate THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.SollwertDate)    WHEN @olUserTypeString THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.SollwertText)    WHEN @olUserTypeCur THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.SollwertNum, 2)        ELSE CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.Sollwert) END) AS Sollwert, "+ 
                                    "(SELECT CASE (abaAnalysenmerkmale.Type)    WHEN @olUserTypeDate THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMinDate)    WHEN @olUserTypeString THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMinText)    WHEN @olUserTypeCur THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMinNum, 2)    ELSE CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMin) END) AS ToleranzAbsolutMin, " +
                                    "(SELECT CASE (abaAnalysenmerkmale.Type)        WHEN @olUserTypeDate THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMaxDate)    WHEN @olUserTypeString THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMaxText)    WHEN @olUserTypeCur THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMaxNum, 2)    ELSE CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMax) END) AS ToleranzAbsolutMax, " +
                                    "abaAnalysenMerkmale.Bezeichnung, "+
                                    "abaAnalysenMerkmale.Nks, "+
                                    "ELBELORVariantenAnzeigeTexte.AuspraegungText AS Variante " +
                                    "FROM KHKVKBelege WITH (ReadUnCommitted) " +
                                    "    INNER JOIN KHKVKBelegeVorgaenge WITH (ReadUnCommitted) " +
                                    "        ON KHKVKBelege.BelID = KHKVKBelegeVorgaenge.BelID " +
                                    "        AND KHKVKBelege.Mandant = KHKVKBelegeVorgaenge.Mandant " +
                                    "    INNER JOIN KHKVKBelegePositionen WITH (ReadUnCommitted) " +
                                    "        ON KHKVKBelege.Mandant = KHKVKBelegePositionen.Mandant " +
                                    "        AND KHKVKBelege.BelID = KHKVKBelegePositionen.BelID " +
                                    "   LEFT JOIN KHKVKBelegePositionenChargen WITH (ReadUnCommitted) " +
                                    "        ON KHKVKBelegePositionenChargen.Mandant = KHKVKBelegePositionen.Mandant " +
                                    "        AND KHKVKBelegePositionenChargen.BelPosID = KHKVKBelegePositionen.BelPosID " +
                                    "   INNER JOIN ELBELORArtikel WITH (ReadUnCommitted) " +
                                    "        ON ELBELORArtikel.Mandant = KHKVKBelegePositionen.Mandant " +
                                    "        AND ELBELORArtikel.Artikelnummer = KHKVKBelegePositionen.Artikelnummer " +
                                    "   LEFT JOIN abaArtikelAnalysenMerkmale WITH (ReadUnCommitted) " +
                                    "        ON abaArtikelAnalysenMerkmale.Mandant = KHKVKBelegePositionen.Mandant " +
                                    "        AND abaArtikelAnalysenMerkmale.Artikelnummer = KHKVKBelegePositionen.Artikelnummer " +
                                    "        AND abaArtikelAnalysenMerkmale.AuspraegungID = KHKVKBelegePositionen.AuspraegungID" +
                                    "       AND abaArtikelAnalysenMerkmale.Aktiv = -1 " +
                                    "   LEFT JOIN abaAnalysenMerkmale WITH (ReadUnCommitted) " +
                                    "       ON abaAnalysenMerkmale.Mandant = abaArtikelAnalysenMerkmale.Mandant " +
                                    "       AND abaAnalysenMerkmale.MerkmalID = abaArtikelAnalysenMerkmale.MerkmalID " +
                                    "        AND abaAnalysenMerkmale.Aktiv = -1 " +
                                    "    LEFT JOIN ELBELORVariantenAnzeigeTexte WITH (ReadUnCommitted) " +
                                    "        ON ELBELORVariantenAnzeigeTexte.Mandant = KHKVKBelegePositionen.Mandant " +
                                    "        AND ELBELORVariantenAnzeigeTexte.AuspraegungID = KHKVKBelegePositionen.AuspraegungID " +
                                    "WHERE KHKVKBelege.BelID = @BelID " +
                                    "   AND KHKVKBelege.Mandant = @Mandant " +
                                    "   AND KHKVKBelegePositionen.PosType = 1 " +
                                    "   AND ISNULL(ELBELORArtikel.USER_MitQSPruefung, 0) = - 1";
            return sRecordsource;
        }

        /// <summary>
        /// Builds the purchase counterpart with the same join chain and filters on the KHKEK
        /// tables. GetData reads the same column names from either result, so any column added here
        /// must also be added to the sales query under the same alias.
        /// </summary>
        private string GetEinkaufRecordsource()
        {
            // Lieferschein is taken from the purchase header, and MengeEKNKS supplies MengeNks;
            // otherwise the select list, CASE conversions and WHERE clause match the sales query.
            string sRecordsource = "SELECT KHKEKBelege.BelID, KHKEKBelege.Belegart, KHKEKBelege.Belegjahr, KHKEKBelege.Belegnummer, KHKEKBelege.Belegdatum, KHKEKBelege.A0Empfaenger, KHKEKBelege.A0Matchcode, KHKEKBelege.Lieferschein AS Lieferschein, KHKEKBelege.Bearbeiter, KHKEKBelegeVorgaenge.VorID, KHKEKBelegePositionen.BelPosID, KHKEKBelegePositionen.Artikelnummer, KHKEKBelegePositionen.AuspraegungID, KHKEKBelegePositionen.Bezeichnung1, KHKEKBelegePositionen.Bezeichnung2, KHKEKBelegePositionenChargen.Charge, ISNULL(KHKEKBelegePositionenChargen.Menge, KHKEKBelegePositionen.Menge) AS Menge, KHKEKBelegePositionen.Mengeneinheit, KHKEKBelegePositionen.MengeEKNKS AS MengeNks, " +
                                    "abaArtikelAnalysenMerkmale.MerkmalID, " +
                                    "(SELECT CASE (abaAnalysenmerkmale.Type)    WHEN @olUserTypeDate THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.SollwertDate)    WHEN @olUserTypeString THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.SollwertText)    WHEN @olUserTypeCur THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.SollwertNum, 2)        ELSE CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.Sollwert) END) AS Sollwert, (SELECT CASE (abaAnalysenmerkmale.Type)    WHEN @olUserTypeDate THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMinDate)    WHEN @olUserTypeString THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMinText)    WHEN @olUserTypeCur THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMinNum, 2)    ELSE CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMin) END) AS ToleranzAbsolutMin, " +
                                    "(SELECT CASE (abaAnalysenmerkmale.Type)        WHEN @olUserTypeDate THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMaxDate)    WHEN @olUserTypeString THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMaxText)    WHEN @olUserTypeCur THEN CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMaxNum, 2)    ELSE CONVERT(VARCHAR(MAX), abaArtikelAnalysenMerkmale.ToleranzAbsolutMax) END) AS ToleranzAbsolutMax, " +
                                    "abaAnalysenMerkmale.Bezeichnung, " +
                                    "abaAnalysenMerkmale.Nks, " +
                                    "ELBELORVariantenAnzeigeTexte.AuspraegungText AS Variante " +
                                    "FROM KHKEKBelege WITH (ReadUnCommitted) " +
                                    "    INNER JOIN KHKEKBelegeVorgaenge WITH (ReadUnCommitted) " +
                                    "        ON KHKEKBelege.BelID = KHKEKBelegeVorgaenge.BelID " +
                                    "        AND KHKEKBelege.Mandant = KHKEKBelegeVorgaenge.Mandant " +
                                    "    INNER JOIN KHKEKBelegePositionen WITH (ReadUnCommitted) " +
                                    "        ON KHKEKBelege.Mandant = KHKEKBelegePositionen.Mandant " +
                                    "        AND KHKEKBelege.BelID = KHKEKBelegePositionen.BelID " +
                                    "   LEFT JOIN KHKEKBelegePositionenChargen WITH (ReadUnCommitted) " +
                                    "        ON KHKEKBelegePositionenChargen.Mandant = KHKEKBelegePositionen.Mandant " +
                                    "        AND KHKEKBelegePositionenChargen.BelPosID = KHKEKBelegePositionen.BelPosID " +
                                    "   INNER JOIN ELBELORArtikel WITH (ReadUnCommitted) " +
                                    "        ON ELBELORArtikel.Mandant = KHKEKBelegePositionen.Mandant " +
                                    "        AND ELBELORArtikel.Artikelnummer = KHKEKBelegePositionen.Artikelnummer " +
                                    "   LEFT JOIN abaArtikelAnalysenMerkmale WITH (ReadUnCommitted) " +
                                    "        ON abaArtikelAnalysenMerkmale.Mandant = KHKEKBelegePositionen.Mandant " +
                                    "        AND abaArtikelAnalysenMerkmale.Artikelnummer = KHKEKBelegePositionen.Artikelnummer " +
                                    "        AND abaArtikelAnalysenMerkmale.AuspraegungID = KHKEKBelegePositionen.AuspraegungID" +
                                    "       AND abaArtikelAnalysenMerkmale.Aktiv = -1 " +
                                    "   LEFT JOIN abaAnalysenMerkmale WITH (ReadUnCommitted) " +
                                    "       ON abaAnalysenMerkmale.Mandant = abaArtikelAnalysenMerkmale.Mandant " +
                                    "       AND abaAnalysenMerkmale.MerkmalID = abaArtikelAnalysenMerkmale.MerkmalID " +
                                    "        AND abaAnalysenMerkmale.Aktiv = -1 " +
                                    "    LEFT JOIN ELBELORVariantenAnzeigeTexte WITH (ReadUnCommitted) " +
                                    "        ON ELBELORVariantenAnzeigeTexte.Mandant = KHKEKBelegePositionen.Mandant " +
                                    "        AND ELBELORVariantenAnzeigeTexte.AuspraegungID = KHKEKBelegePositionen.AuspraegungID " +
                                    "WHERE KHKEKBelege.BelID = @BelID " +
                                    "   AND KHKEKBelege.Mandant = @Mandant " +
                                    "   AND KHKEKBelegePositionen.PosType = 1 " +
                                    "   AND ISNULL(ELBELORArtikel.USER_MitQSPruefung, 0) = - 1";
            return sRecordsource;
        }
    }
}
