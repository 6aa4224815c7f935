/*
 * Looks up, for one Mandant, the document positions that carry a given charge of an article and
 * AuspraegungID. Depending on the Erfassungsart it reads either the KHKEKBelege tables or the
 * KHKVKBelege tables. GetChargeReferenzenEkVk builds a filter from parameter placeholders plus
 * fixed PosType and SaveStatus values and passes it to one of two private builders, which wrap it
 * into a grouped SELECT. It then runs that SQL through GenericDeviceDapper on the Mandant's main
 * device and fills BelegnummerFormatiert on each returned row. The VK builder joins two SELECTs
 * with UNION, so both halves must keep identical column lists. No state is kept between calls.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using EKBelegPositionTypen = Renlarex.OfficeLine.Wawi.Tools.Positionstyp;
using VKBelegPositionTypen = Renlarex.OfficeLine.Wawi.Tools.Positionstyp;
using BelStatus = Renlarex.OfficeLine.Wawi.Tools.BelegSpeicherstatus;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    /// <summary>
    /// Static and stateless: every call builds its SQL string from scratch, so concurrent calls
    /// share nothing but the database connection the Mandant provides.
    /// </summary>
    public static class AbfBelegeData
    {
        /// <summary>
        /// Chargenreferenzen ermitteln
        /// </summary>
        /// <param name="man">The Mandant.</param>
        /// <param name="erfassungsart">The erfassungsart.</param>
        /// <param name="artikelnummer">The artikelnummer.</param>
        /// <param name="auspraegungId">The auspraegungId.</param>
        /// <param name="charge">The charge.</param>
        /// <returns>IEnumerable&lt;ChargeReferenzenEkVkItem&gt;.</returns>
        public static IEnumerable<ChargeReferenzenEkVkItem> GetChargeReferenzenEkVk(Mandant man, Erfassungsart erfassungsart, string artikelnummer, int auspraegungId, string charge)
        {
            // sql and whereClause are both assigned in each branch below, so after the if/else
            // they always hold the text for the chosen table family.
            string sql, whereClause;
            // Only Erfassungsart.e4100 selects the KHKEKBelege tables and the EK number formatter;
            // every other Erfassungsart value falls through to the KHKVKBelege tables.
            if (erfassungsart == Erfassungsart.e4100)
            {
                // Caller-supplied values stay as @-placeholders and are bound from the anonymous
                // parameter object further down. The article, AuspraegungID and charge are matched
                // on ELBELORChargen, which each builder joins to the position's or parts-list
                // row's article.
                whereClause = "KHKEKBelegePositionen.Mandant = @Mandant AND " +
                              "ELBELORChargen.Artikel = @Artikelnummer AND ELBELORChargen.AuspraegungID = @AuspraegungID AND ELBELORChargen.Charge = @Charge";

                // PosType and SaveStatus come from enum constants, not caller input, so they are
                // formatted straight into the SQL text as integers; for example, with Artikel as
                // the PosType, only positions of that type remain.
                whereClause += string.Format(" AND KHKEKBelegePositionen.PosType = {0}", (int) EKBelegPositionTypen.Artikel);
                whereClause += string.Format(" AND KHKEKBelegePositionen.SaveStatus = {0}", (int)BelStatus.Gebucht);

                // The EK builder adds its own BelPosStID = 0 condition to this filter before
                // appending WHERE.
                sql = GetRecordSourceReferenzenEk(whereClause);
            }
            else
            {
                // Same filter shape as the EK branch, with KHKVKBelegePositionen in place of the
                // EK position table.
                whereClause = "KHKVKBelegePositionen.Mandant = @Mandant AND " +
                              "ELBELORChargen.Artikel = @Artikelnummer AND ELBELORChargen.AuspraegungID = @AuspraegungID AND ELBELORChargen.Charge = @Charge";

                // In the VK parts-list SELECT, this PosType test still applies to the parent
                // position in KHKVKBelegePositionen, not to the parts-list row.
                whereClause += string.Format(" AND KHKVKBelegePositionen.PosType = {0}", (int)VKBelegPositionTypen.Artikel);
                whereClause += string.Format(" AND KHKVKBelegePositionen.SaveStatus = {0}", (int)BelStatus.Gebucht);

                // An empty tableJoin and mitPaletten = false mean no extra join text and no
                // Versandeinheit column. The VK result therefore has one column fewer than a call
                // with pallets would produce.
                sql = GetRecordSourceReferenzenVk(whereClause, "", false);
            }


            // Null article numbers and charges are replaced by empty strings. A comparison with
            // NULL would match no row, while an empty string matches rows whose stored value is
            // empty.
            var parameters = new
            {
                Mandant = man.Id,
                AuspraegungId = auspraegungId,
                Artikelnummer = artikelnummer ?? string.Empty,
                Charge = charge ?? string.Empty
            };

            // ToList materializes the rows so that the ForEach below can set BelegnummerFormatiert
            // on the same objects the caller receives. The result is an empty list, not null, when
            // nothing matches.
            var daten = GenericDeviceDapper.Query<ChargeReferenzenEkVkItem>(man.MainDevice, sql, parameters).ToList();

            if (daten.Any())
            {
                // Each row gets its display number here, after the query, because the formatting
                // is done by the Mandant's WawiMethods and not in SQL.
                daten.ForEach(p =>
                {
                    // Properties cannot be passed by ref, so Belegjahr and Belegnummer are copied
                    // into locals. Whatever FormatBelegnummer does to its ref arguments stays in
                    // these locals and does not reach the row's own properties.
                    var belegjahr = p.Belegjahr;
                    var belegnummer = p.Belegnummer.ToInt32();
                    // The formatter follows the same branch as the query: FormatBelegnummerEK for
                    // e4100 rows, FormatBelegnummer for all others.
                    if (erfassungsart == Erfassungsart.e4100)
                        p.BelegnummerFormatiert = man.WawiMethods.FormatBelegnummerEK(belegjahr, belegnummer);
                    else
                        p.BelegnummerFormatiert = man.WawiMethods.FormatBelegnummer(ref belegjahr, ref belegnummer);
                });
            }

            // Rows come back in the order the database returns them; neither builder adds an ORDER
            // BY.
            return daten;
        }

        /// <summary>
        /// Builds the EK query: one row per document, position, article, AuspraegungID and charge,
        /// with every non-grouped column reduced by MIN and the quantities summed.
        /// </summary>
        private static string GetRecordSourceReferenzenEk(string whereClause)
        {
            // TabID is fixed at 1, and A0Telefon, A0Telefax and A0EMail are NULL literals because
            // only the A1 address is joined here. There is no Faktor column, so on EK rows that
            // property is not filled from the query.
            var recordsource = "SELECT 1 AS TabID" +
                                        ", COUNT(1) AS Anz" +
                                        ", MIN(KHKEKBelege.Mandant) AS Mandant" +
                                        ", MIN(KHKEKBelege.BelID) AS BelID" +
                                        ", MIN(KHKEKBelege.Belegjahr) AS Belegjahr" +
                                        ", MIN(KHKEKBelege.Belegdatum) AS Belegdatum" +
                                        ", MIN(KHKEKBelege.Belegnummer) AS Belegnummer" +
                                        ", MIN(KHKEKBelege.Periode) AS Periode" +
                                        ", MIN(KHKEKBelege.Belegart) AS Belegart" +
                                        ", MIN(KHKEKBelege.Belegkennzeichen) AS Belegkennzeichen" +
            
                                        ", MIN(KHKEKBelege.A0Empfaenger) AS A0Empfaenger" +
                                        ", MIN(KHKEKBelege.A0Matchcode) AS A0Matchcode" +
                                        ", MIN(KHKEKBelege.A0Anrede) AS A0Anrede" +
                                        ", MIN(KHKEKBelege.A0Name1) AS A0Name1" +
                                        ", MIN(KHKEKBelege.A0Name2) AS A0Name2" +
                                        ", MIN(KHKEKBelege.A0Zusatz) AS A0Zusatz" +
                                        ", MIN(KHKEKBelege.A0Strasse) AS A0Strasse" +
                                        ", MIN(KHKEKBelege.A0Land) AS A0Land" +
                                        ", MIN(KHKEKBelege.A0PLZ) AS A0PLZ" +
                                        ", MIN(KHKEKBelege.A0Ort) AS A0Ort" +
                                        ", NULL AS A0Telefon" +
                                        ", NULL AS A0Telefax" +
                                        ", NULL AS A0EMail" +
                                        ", MIN(KHKEKBelege.A1Anrede) AS A1Anrede" +
                                        ", MIN(KHKEKBelege.A1Name1) AS A1Name1" +
                                        ", MIN(KHKEKBelege.A1Name2) AS A1Name2" +
                                        ", MIN(KHKEKBelege.A1Zusatz) AS A1Zusatz" +
                                        ", MIN(KHKEKBelege.A1Strasse) AS A1Strasse" +
                                        ", MIN(KHKEKBelege.A1Land) AS A1Land" +
                                        ", MIN(KHKEKBelege.A1PLZ) AS A1PLZ" +
                                        ", MIN(KHKEKBelege.A1Ort) AS A1Ort" +
                                        ", MIN(ELBELORAdressenA1.Telefon) AS A1Telefon" +
                                        ", MIN(ELBELORAdressenA1.Telefax) AS A1Telefax" +
                                        ", MIN(ELBELORAdressenA1.EMail) AS A1EMail" +

                                        ", MIN(KHKEKBelegePositionen.BelPosId) AS BelPosId" +
                                        ", MIN(KHKEKBelegePositionen.\"Index\") AS BelPosIndex" +
                                        ", MIN(KHKEKBelegePositionen.Artikelnummer) AS Artikelnummer" +
                                        ", MIN(KHKEKBelegePositionen.AuspraegungID) AS AuspraegungID" +
                                        ", MIN(KHKEKBelegePositionen.Bezeichnung1) AS Bezeichnung1" +
                                        ", MIN(KHKEKBelegePositionen.Bezeichnung2) AS Bezeichnung2" +
                                        ", MIN(KHKEKBelegePositionen.MengeBasiseinheit) AS MengeBasiseinheit" +
                                        ", SUM(KHKEKBelegePositionen.MengeBasis) AS BelPosMengeBasis" +
                                        ", MIN(KHKEKBelegePositionen.MengeBasisNKS) AS MengeBasisNKS" +
                                       
                                        ", MIN(KHKEKBelegePositionenChargen.Charge) AS Charge" +
                                        ", SUM(KHKEKBelegePositionenChargen.Menge) AS MengeCharge" +
                                        ", MIN(ELBELORChargen.Verfallsdatum) AS Verfallsdatum" +
                                        ", MIN(ELBELORChargen.USER_ChargeExtern) AS USER_ChargeExtern" +
                                        ", MIN(ELBELORChargen.USER_ChargeExternBemerkung) AS USER_ChargeExternBemerkung" +
                                        

                                        " FROM KHKEKBelege" +

                                        " LEFT JOIN ELBELORAdressen AS ELBELORAdressenA1" +
                                        " ON ELBELORAdressenA1.Mandant = KHKEKBelege.Mandant" +
                                        " AND ELBELORAdressenA1.Adresse = KHKEKBelege.A1AdressNr" +

                                        " INNER JOIN KHKEKBelegePositionen" +
                                        " ON KHKEKBelegePositionen.BelID = KHKEKBelege.BelID" +
                                        " AND KHKEKBelegePositionen.Mandant = KHKEKBelege.Mandant" +

                                        " INNER JOIN KHKEKBelegePositionenLager" +
                                        " ON KHKEKBelegePositionenLager.Mandant = KHKEKBelegePositionen.Mandant" +
                                        " AND KHKEKBelegePositionenLager.BelPosId = KHKEKBelegePositionen.BelPosId" +

                                        " INNER JOIN KHKEKBelegePositionenChargen" +
                                        " ON KHKEKBelegePositionenChargen.Mandant = KHKEKBelegePositionenLager.Mandant" +
                                        " AND KHKEKBelegePositionenChargen.BelPosId = KHKEKBelegePositionenLager.BelPosId" +
                                        " AND KHKEKBelegePositionenChargen.BelPosStID = KHKEKBelegePositionenLager.BelPosStID" +
                                        " AND KHKEKBelegePositionenChargen.PlatzID = KHKEKBelegePositionenLager.PlatzID" +

                                        " INNER JOIN ELBELORChargen" +
                                        " ON (ELBELORChargen.Mandant = KHKEKBelegePositionenChargen.Mandant)" +
                                        " AND (ELBELORChargen.Charge = KHKEKBelegePositionenChargen.Charge)" +
                                        " AND (ELBELORChargen.Artikel = KHKEKBelegePositionen.Artikelnummer)" +
                                        " AND (ELBELORChargen.AuspraegungID = KHKEKBelegePositionen.AuspraegungID)";

            // Keeps only storage rows with BelPosStID 0, the same value the VK direct SELECT puts
            // into its join. In the VK parts-list SELECT, BelPosStID is linked to
            // KHKVKBelegeStuecklisten instead.
            whereClause = whereClause.ClauseAnd("(KHKEKBelegePositionenLager.BelPosStID = 0)", true);
            // WHERE is appended only when there is filter text, so a blank filter yields a query
            // over all joined rows.
            if (!string.IsNullOrWhiteSpace(whereClause))
                recordsource += " WHERE " + whereClause;

            // Rows are grouped per document, position, article, AuspraegungID and charge, so
            // several storage-place rows collapse into one. For example, a charge split over two
            // PlatzID rows with 5 and 3 gives MengeCharge 8 and Anz 2.
            recordsource += " GROUP BY KHKEKBelege.Mandant, KHKEKBelege.BelID " +
                            ", KHKEKBelegePositionenChargen.BelPosId " +
                            ", KHKEKBelegePositionen.Artikelnummer " +
                            ", KHKEKBelegePositionen.AuspraegungID " +
                            ", KHKEKBelegePositionenChargen.Charge";

            // The returned text still contains the @Mandant, @Artikelnummer, @AuspraegungID and
            // @Charge placeholders; they are bound only when the query runs.
            return recordsource;
        }

        /// <summary>
        /// Builds the VK query as a UNION of two grouped SELECTs. TabID 1 covers charges booked on
        /// the position itself, and TabID 2 covers charges booked on rows of
        /// KHKVKBelegeStuecklisten belonging to a position. tableJoin and mitPaletten are applied
        /// to both halves alike.
        /// </summary>
        private static string GetRecordSourceReferenzenVk(string whereClause, string tableJoin, bool mitPaletten)
        {
            // The string is built up in order: select list, joins, WHERE and GROUP BY for the
            // first SELECT, then the same for the second SELECT.
            string recordsource;

            #region 1 -> Direkt

            // Unlike the EK query, both A0 and A1 contact columns come from joined ELBELORAdressen
            // rows. Faktor is the constant 1, because these rows refer to the position's own
            // quantity.
            recordsource = "SELECT 1 AS TabID" +
                           ", COUNT(1) AS Anz" +
                           ", MIN(KHKVKBelege.Mandant) AS Mandant" +
                           ", MIN(KHKVKBelege.BelID) AS BelID" +
                           ", MIN(KHKVKBelege.Belegjahr) AS Belegjahr" +
                           ", MIN(KHKVKBelege.Belegdatum) AS Belegdatum" +
                           ", MIN(KHKVKBelege.Belegnummer) AS Belegnummer" +
                           ", MIN(KHKVKBelege.Periode) AS Periode" +
                           ", MIN(KHKVKBelege.Belegart) AS Belegart" +
                           ", MIN(KHKVKBelege.Belegkennzeichen) AS Belegkennzeichen" +

                           ", MIN(KHKVKBelege.A0Empfaenger) AS A0Empfaenger" +
                           ", MIN(KHKVKBelege.A0Matchcode) AS A0Matchcode" +
                           ", MIN(KHKVKBelege.A0Anrede) AS A0Anrede" +
                           ", MIN(KHKVKBelege.A0Name1) AS A0Name1" +
                           ", MIN(KHKVKBelege.A0Name2) AS A0Name2" +
                           ", MIN(KHKVKBelege.A0Zusatz) AS A0Zusatz" +
                           ", MIN(KHKVKBelege.A0Strasse) AS A0Strasse" +
                           ", MIN(KHKVKBelege.A0Land) AS A0Land" +
                           ", MIN(KHKVKBelege.A0PLZ) AS A0PLZ" +
                           ", MIN(KHKVKBelege.A0Ort) AS A0Ort" +
                           ", MIN(ELBELORAdressenA0.Telefon) AS A0Telefon" +
                           ", MIN(ELBELORAdressenA0.Telefax) AS A0Telefax" +
                           ", MIN(ELBELORAdressenA0.EMail) AS A0EMail" +
                           ", MIN(KHKVKBelege.A1Anrede) AS A1Anrede" +
                           ", MIN(KHKVKBelege.A1Name1) AS A1Name1" +
                           ", MIN(KHKVKBelege.A1Name2) AS A1Name2" +
                           ", MIN(KHKVKBelege.A1Zusatz) AS A1Zusatz" +
                           ", MIN(KHKVKBelege.A1Strasse) AS A1Strasse" +
                           ", MIN(KHKVKBelege.A1Land) AS A1Land" +
                           ", MIN(KHKVKBelege.A1PLZ) AS A1PLZ" +
                           ", MIN(KHKVKBelege.A1Ort) AS A1Ort" +
                           ", MIN(ELBELORAdressenA1.Telefon) AS A1Telefon" +
                           ", MIN(ELBELORAdressenA1.Telefax) AS A1Telefax" +
                           ", MIN(ELBELORAdressenA1.EMail) AS A1EMail" +

                           ", MIN(KHKVKBelegePositionen.BelPosId) AS BelPosId" +
                           ", MIN(KHKVKBelegePositionen.\"Index\") AS BelPosIndex" +
                           ", MIN(KHKVKBelegePositionen.Artikelnummer) AS Artikelnummer" +
                           ", MIN(KHKVKBelegePositionen.AuspraegungID) AS AuspraegungID" +
                           ", MIN(KHKVKBelegePositionen.Bezeichnung1) AS Bezeichnung1" +
                           ", MIN(KHKVKBelegePositionen.Bezeichnung2) AS Bezeichnung2" +
                           ", MIN(KHKVKBelegePositionen.MengeBasiseinheit) AS MengeBasiseinheit" +
                           ", SUM(KHKVKBelegePositionen.MengeBasis) AS BelPosMengeBasis" +
                           ", MIN(KHKVKBelegePositionen.MengeBasisNKS) AS MengeBasisNKS" +
                           ", 1 AS Faktor" +

                           ", MIN(KHKVKBelegePositionenChargen.Charge) AS Charge" +
                           ", SUM(KHKVKBelegePositionenChargen.Menge) AS MengeCharge" +
                           ", MIN(ELBELORChargen.Verfallsdatum) AS Verfallsdatum" +
                           ", MIN(ELBELORChargen.USER_ChargeExtern) AS USER_ChargeExtern" +
                           ", MIN(ELBELORChargen.USER_ChargeExternBemerkung) AS USER_ChargeExternBemerkung";

            // The Versandeinheit column, the pallet join and the extra GROUP BY column must be
            // added together, and in both halves. Otherwise the UNION would have unequal column
            // counts or MIN would hide the split by shipping unit.
            if (mitPaletten)
                recordsource += ", MIN(abaVKPalettenPosChargen.Versandeinheit) AS Versandeinheit";

            // Every VK table here is read with the READUNCOMMITTED table hint, so rows from
            // transactions not yet committed can appear in the result.
            recordsource += " FROM KHKVKBelege WITH (ReadUnCommitted)" +

                            " LEFT JOIN ELBELORAdressen AS ELBELORAdressenA0 WITH (ReadUnCommitted)" +
                            " ON ELBELORAdressenA0.Mandant = KHKVKBelege.Mandant" +
                            " AND ELBELORAdressenA0.Adresse = KHKVKBelege.A0AdressNr" +

                            " LEFT JOIN ELBELORAdressen AS ELBELORAdressenA1 WITH (ReadUnCommitted)" +
                            " ON ELBELORAdressenA1.Mandant = KHKVKBelege.Mandant" +
                            " AND ELBELORAdressenA1.Adresse = KHKVKBelege.A1AdressNr" +

                            " INNER JOIN KHKVKBelegePositionen WITH (ReadUnCommitted)" +
                            " ON KHKVKBelegePositionen.Mandant = KHKVKBelege.Mandant" +
                            " AND KHKVKBelegePositionen.BelID = KHKVKBelege.BelID" +

                            " INNER JOIN KHKVKBelegePositionenLager WITH (ReadUnCommitted)" +
                            " ON KHKVKBelegePositionenLager.Mandant = KHKVKBelegePositionen.Mandant" +
                            " AND KHKVKBelegePositionenLager.BelPosId = KHKVKBelegePositionen.BelPosId" +
                            " AND KHKVKBelegePositionenLager.BelPosStID = 0" +

                            " INNER JOIN KHKVKBelegePositionenChargen WITH (ReadUnCommitted)" +
                            " ON KHKVKBelegePositionenChargen.Mandant = KHKVKBelegePositionenLager.Mandant" +
                            " AND KHKVKBelegePositionenChargen.BelPosId = KHKVKBelegePositionenLager.BelPosId" +
                            " AND KHKVKBelegePositionenChargen.BelPosStID = KHKVKBelegePositionenLager.BelPosStID" +
                            " AND KHKVKBelegePositionenChargen.PlatzID = KHKVKBelegePositionenLager.PlatzID" +

                            " INNER JOIN ELBELORChargen WITH (ReadUnCommitted)" +
                            " ON (ELBELORChargen.Mandant = KHKVKBelegePositionenChargen.Mandant)" +
                            " AND (ELBELORChargen.Charge = KHKVKBelegePositionenChargen.Charge)" +
                            " AND (ELBELORChargen.Artikel = KHKVKBelegePositionen.Artikelnummer)" +
                            " AND (ELBELORChargen.AuspraegungID = KHKVKBelegePositionen.AuspraegungID)";

            // LEFT JOIN keeps charge rows that have no pallet entry; their Versandeinheit is NULL.
            if (mitPaletten)
            {
                recordsource += " LEFT JOIN abaVKPalettenPosChargen WITH (ReadUnCommitted) " +
                                " ON (abaVKPalettenPosChargen.Mandant = KHKVKBelegePositionenChargen.Mandant)" +
                                " AND (abaVKPalettenPosChargen.Charge = KHKVKBelegePositionenChargen.Charge)" +
                                " AND (abaVKPalettenPosChargen.BelPosID = KHKVKBelegePositionenChargen.BelPosID)" +
                                " AND (abaVKPalettenPosChargen.BelPosStID = KHKVKBelegePositionenChargen.BelPosStID)";
            }

            // tableJoin is raw SQL inserted after the fixed joins and before WHERE. Any table it
            // adds can be referenced by the filter text, and it is repeated verbatim in the second
            // SELECT.
            if (!string.IsNullOrWhiteSpace(tableJoin))
                recordsource += "  " + tableJoin;

            // The caller's filter applies only to this first SELECT here; the second SELECT
            // combines it with its own conditions further down.
            if (!string.IsNullOrWhiteSpace(whereClause))
                recordsource += " WHERE " + whereClause;

            // With pallets, Versandeinheit is also grouped on. A charge spread over two shipping
            // units then yields two rows, each with its own MengeCharge.
            recordsource += " GROUP BY KHKVKBelege.Mandant, KHKVKBelege.BelID " +
                            ", KHKVKBelegePositionenChargen.BelPosId " +
                            ", KHKVKBelegePositionen.Artikelnummer " +
                            ", KHKVKBelegePositionen.AuspraegungID " +
                            ", KHKVKBelegePositionenChargen.Charge";

            if (mitPaletten)
                recordsource += " , abaVKPalettenPosChargen.Versandeinheit";

            #endregion

            // UNION removes duplicate rows between the halves. Because TabID differs (1 versus 2),
            // rows from the two halves never merge with each other.
            recordsource += " UNION ";

            #region 2 -> Stücklisten

            // TabID 2 takes article, AuspraegungID, descriptions and base quantities from
            // KHKVKBelegeStuecklisten, while document number and position index still come from
            // the parent position.
            recordsource += "SELECT 2 AS TabID" +
                           ", COUNT(1) AS Anz" +
                           ", MIN(KHKVKBelege.Mandant) AS Mandant" +
                           ", MIN(KHKVKBelege.BelID) AS BelID" +
                           ", MIN(KHKVKBelege.Belegjahr) AS Belegjahr" +
                           ", MIN(KHKVKBelege.Belegdatum) AS Belegdatum" +
                           ", MIN(KHKVKBelege.Belegnummer) AS Belegnummer" +
                           ", MIN(KHKVKBelege.Periode) AS Periode" +
                           ", MIN(KHKVKBelege.Belegart) AS Belegart" +
                           ", MIN(KHKVKBelege.Belegkennzeichen) AS Belegkennzeichen" +

                           ", MIN(KHKVKBelege.A0Empfaenger) AS A0Empfaenger" +
                           ", MIN(KHKVKBelege.A0Matchcode) AS A0Matchcode" +
                           ", MIN(KHKVKBelege.A0Anrede) AS A0Anrede" +
                           ", MIN(KHKVKBelege.A0Name1) AS A0Name1" +
                           ", MIN(KHKVKBelege.A0Name2) AS A0Name2" +
                           ", MIN(KHKVKBelege.A0Zusatz) AS A0Zusatz" +
                           ", MIN(KHKVKBelege.A0Strasse) AS A0Strasse" +
                           ", MIN(KHKVKBelege.A0Land) AS A0Land" +
                           ", MIN(KHKVKBelege.A0PLZ) AS A0PLZ" +
                           ", MIN(KHKVKBelege.A0Ort) AS A0Ort" +
                           ", MIN(ELBELORAdressenA0.Telefon) AS A0Telefon" +
                           ", MIN(ELBELORAdressenA0.Telefax) AS A0Telefax" +
                           ", MIN(ELBELORAdressenA0.EMail) AS A0EMail" +
                           ", MIN(KHKVKBelege.A1Anrede) AS A1Anrede" +
                           ", MIN(KHKVKBelege.A1Name1) AS A1Name1" +
                           ", MIN(KHKVKBelege.A1Name2) AS A1Name2" +
                           ", MIN(KHKVKBelege.A1Zusatz) AS A1Zusatz" +
                           ", MIN(KHKVKBelege.A1Strasse) AS A1Strasse" +
                           ", MIN(KHKVKBelege.A1Land) AS A1Land" +
                           ", MIN(KHKVKBelege.A1PLZ) AS A1PLZ" +
                           ", MIN(KHKVKBelege.A1Ort) AS A1Ort" +
                           ", MIN(ELBELORAdressenA1.Telefon) AS A1Telefon" +
                           ", MIN(ELBELORAdressenA1.Telefax) AS A1Telefax" +
                           ", MIN(ELBELORAdressenA1.EMail) AS A1EMail" +

                           ", MIN(KHKVKBelegePositionen.BelPosId) AS BelPosId" +
                           ", MIN(KHKVKBelegePositionen.\"Index\") AS BelPosIndex" +
                           ", MIN(KHKVKBelegeStuecklisten.Artikelnummer) AS Artikelnummer" +
                           ", MIN(KHKVKBelegeStuecklisten.AuspraegungID) AS AuspraegungID" +
                           ", MIN(KHKVKBelegeStuecklisten.Bezeichnung1) AS Bezeichnung1" +
                           ", MIN(KHKVKBelegeStuecklisten.Bezeichnung2) AS Bezeichnung2" +
                           ", MIN(KHKVKBelegeStuecklisten.MengeBasiseinheit) AS MengeBasiseinheit" +
                           ", SUM(KHKVKBelegeStuecklisten.MengeBasis) AS BelPosMengeBasis" +
                           ", MIN(KHKVKBelegeStuecklisten.MengeBasisNKS) AS MengeBasisNKS" +
                           ", SUM(KHKVKBelegeStuecklisten.MengeBasis) / (CASE WHEN SUM(KHKVKBelegePositionen.MengeBasis) = 0 THEN 1 ELSE SUM(KHKVKBelegePositionen.MengeBasis) END) AS Faktor" +

                           ", MIN(KHKVKBelegePositionenChargen.Charge) AS Charge" +
                           ", SUM(KHKVKBelegePositionenChargen.Menge) AS MengeCharge" +
                           ", MIN(ELBELORChargen.Verfallsdatum) AS Verfallsdatum" +
                           ", MIN(ELBELORChargen.USER_ChargeExtern) AS USER_ChargeExtern" +
                           ", MIN(ELBELORChargen.USER_ChargeExternBemerkung) AS USER_ChargeExternBemerkung";

            // Must stay in step with the Versandeinheit column of the first SELECT, or the UNION
            // fails on mismatched column counts.
            if (mitPaletten)
                recordsource += ", MIN(abaVKPalettenPosChargen.Versandeinheit) AS Versandeinheit";

            // The parts-list rows are reached through the parent position. Storage and charge rows
            // are then matched on the parts-list row's BelPosStID, and ELBELORChargen is matched
            // on the parts-list article rather than the position article.
            recordsource += " FROM KHKVKBelege WITH (ReadUnCommitted)" +
                            " LEFT JOIN ELBELORAdressen AS ELBELORAdressenA0 WITH (ReadUnCommitted)" +
                            "   ON ELBELORAdressenA0.Mandant = KHKVKBelege.Mandant" +
                            "  AND ELBELORAdressenA0.Adresse = KHKVKBelege.A0AdressNr" +

                            " LEFT JOIN ELBELORAdressen AS ELBELORAdressenA1 WITH (ReadUnCommitted)" +
                            "   ON ELBELORAdressenA1.Mandant = KHKVKBelege.Mandant" +
                            "  AND ELBELORAdressenA1.Adresse = KHKVKBelege.A1AdressNr" +

                            " INNER JOIN KHKVKBelegePositionen WITH (ReadUnCommitted)" +
                            "   ON KHKVKBelegePositionen.Mandant = KHKVKBelege.Mandant" +
                            "  AND KHKVKBelegePositionen.BelID = KHKVKBelege.BelID" +

                            " INNER JOIN KHKVKBelegeStuecklisten" +
                            "   ON KHKVKBelegeStuecklisten.Mandant = KHKVKBelegePositionen.Mandant " +
                            "  AND KHKVKBelegeStuecklisten.BelPosID = KHKVKBelegePositionen.BelPosID" +

                            " INNER JOIN KHKVKBelegePositionenLager WITH (ReadUnCommitted)" +
                            "   ON KHKVKBelegePositionenLager.Mandant = KHKVKBelegeStuecklisten.Mandant " +
                            "  AND KHKVKBelegePositionenLager.BelPosId = KHKVKBelegeStuecklisten.BelPosId " +
                            "  AND KHKVKBelegePositionenLager.BelPosStID = KHKVKBelegeStuecklisten.BelPosStID" +

                            " INNER JOIN KHKVKBelegePositionenChargen WITH (ReadUnCommitted)" +
                            "   ON KHKVKBelegePositionenChargen.Mandant = KHKVKBelegePositionenLager.Mandant" +
                            "  AND KHKVKBelegePositionenChargen.BelPosId = KHKVKBelegePositionenLager.BelPosId" +
                            "  AND KHKVKBelegePositionenChargen.BelPosStID = KHKVKBelegePositionenLager.BelPosStID" +
                            "  AND KHKVKBelegePositionenChargen.PlatzID = KHKVKBelegePositionenLager.PlatzID" +

                            " INNER JOIN ELBELORChargen WITH (ReadUnCommitted)" +
                            "   ON (ELBELORChargen.Mandant = KHKVKBelegePositionenChargen.Mandant)" +
                            "  AND (ELBELORChargen.Charge = KHKVKBelegePositionenChargen.Charge)" +
                            "  AND (ELBELORChargen.Artikel = KHKVKBelegeStuecklisten.Artikelnummer)" +
                            "  AND (ELBELORChargen.AuspraegungID = KHKVKBelegeStuecklisten.AuspraegungID)";

            // Same pallet join as in the first SELECT, matched on the charge row's BelPosStID,
            // which here is the parts-list row's id.
            if (mitPaletten)
            {
                recordsource += " LEFT JOIN abaVKPalettenPosChargen WITH (ReadUnCommitted) " +
                                " ON (abaVKPalettenPosChargen.Mandant = KHKVKBelegePositionenChargen.Mandant)" +
                                " AND (abaVKPalettenPosChargen.Charge = KHKVKBelegePositionenChargen.Charge)" +
                                " AND (abaVKPalettenPosChargen.BelPosID = KHKVKBelegePositionenChargen.BelPosID)" +
                                " AND (abaVKPalettenPosChargen.BelPosStID = KHKVKBelegePositionenChargen.BelPosStID)";
            }

            // The same tableJoin text is inserted here, so it must make sense against the tables
            // of both halves.
            if (!string.IsNullOrWhiteSpace(tableJoin))
                recordsource += "  " + tableJoin;

            // A parts-list row qualifies if it has StuecklistenTyp below 2 and Referenz 0, or if
            // its Referenz points to a BelPosStID whose row has Stuecklistentyp above 1. In both
            // cases the parent position must itself have Stuecklistentyp above 1. Only the Mandant
            // is correlated in the subquery.
            const string stuecklistenWhere = "  ((KHKVKBelegeStuecklisten.StuecklistenTyp < 2 AND KHKVKBelegeStuecklisten.Referenz = 0)" +
                                             "   OR (KHKVKBelegeStuecklisten.Referenz > 0 AND KHKVKBelegeStuecklisten.Referenz IN " +
                                             "      (SELECT BelPosStID FROM KHKVKBelegeStuecklisten " +
                                             "     WHERE Mandant = KHKVKBelege.Mandant AND Stuecklistentyp > 1)))" +
                                             "  AND (KHKVKBelegePositionen.Stuecklistentyp > 1)";

            // The caller's filter is used only when it has content; otherwise the parts-list
            // conditions alone form the WHERE.
            var where = !string.IsNullOrWhiteSpace(whereClause) ? whereClause.ClauseAnd(stuecklistenWhere) : stuecklistenWhere;
            // Unlike the first SELECT, this half always has a WHERE, because the parts-list
            // conditions are always present.
            recordsource += " WHERE " + where;

            // Grouping uses the parts-list article and AuspraegungID, so two parts-list rows with
            // the same article and charge under one position sum into one row.
            recordsource += " GROUP BY KHKVKBelege.Mandant, KHKVKBelege.BelID" +
                            ", KHKVKBelegePositionenChargen.BelPosId " +
                            ", KHKVKBelegeStuecklisten.Artikelnummer " +
                            ", KHKVKBelegeStuecklisten.AuspraegungID " +
                            ", KHKVKBelegePositionenChargen.Charge";

            // Must match the extra GROUP BY column of the first SELECT so that both halves split
            // rows by Versandeinheit in the same way.
            if (mitPaletten)
                recordsource += " , abaVKPalettenPosChargen.Versandeinheit";

            #endregion

            // The combined text has no ORDER BY and still carries the caller's @-placeholders,
            // which must be bound when the query runs.
            return recordsource;
        }
    }
}
