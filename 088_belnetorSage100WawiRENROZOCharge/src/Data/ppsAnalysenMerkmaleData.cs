/*
 * Reads and prepares lot-related data for manufacturing-order positions. Analysis characteristics
 * are copied from the resource list into the order positions without duplicates. Stock of the
 * position's material is loaded and its lots are narrowed in place by approved analysis values and
 * by a minimum release status. The result is then turned into per-lot info rows with quantity,
 * storage places and a one-letter status. Get calls GetLagerBestand, which calls
 * GetPpsChargenAnalysenApproved and FilterChargenApproved. Get then passes the filtered stock to
 * GetChargenInfo.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Data;
using System.Data.Common;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using Dapper;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using Renlarex.OfficeLine.Data.Entities;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
    /// <summary>
    /// All methods are static and share no state; each works on the Mandant's main device
    /// connection and transaction.
    /// </summary>
    public static class PpsAnalysenMerkmaleData
    {
        #region Update-Methoden

        /// <summary>
        /// Insert - alle übernehmen
        /// </summary>
        public static void InsertAnalysenmerkmaleFromRessourcenlisteIntoFaBeleg(Mandant man, int faBelId)
        {
            // Passing 0 as position id means all positions of the order are processed.
            InsertAnalysenmerkmaleFromRessourcenlisteIntoFaBeleg(man, faBelId, 0);
        }

        /// <summary>
        /// Insert - alle übernehmen
        /// </summary>
        public static void InsertAnalysenmerkmaleFromRessourcenlisteIntoFaBeleg(Mandant man, int faBelId, int faBelPosId)
        {
            // Each order position is linked to its resource-list position through
            // BelPosIDRessourcenliste, and that position's characteristics with target values and
            // tolerances are copied row by row.
            string sql = @"INSERT INTO abaPpsFaBelegePositionenAnalysenMerkmale
(Mandant, BelID, BelPosID, MerkmalID 
, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum 
, SollwertText, ToleranzAbsolutMinText, ToleranzAbsolutMaxText 
, SollwertDate, ToleranzAbsolutMinDate, ToleranzAbsolutMaxDate)
SELECT fbp.Mandant, fbp.BelID AS BelID, fbp.BelPosID AS BelPosID, pam.MerkmalID 
, pam.SollwertNum, pam.ToleranzAbsolutMinNum, pam.ToleranzAbsolutMaxNum 
, pam.SollwertText, pam.ToleranzAbsolutMinText, pam.ToleranzAbsolutMaxText 
, pam.SollwertDate, pam.ToleranzAbsolutMinDate, pam.ToleranzAbsolutMaxDate
FROM ELBELORPpsFaBelegePositionen fbp WITH(ReadUncommitted)
    INNER JOIN ELBELORPpsRessourcenPositionen prp WITH(ReadUncommitted) 
    ON prp.Mandant = fbp.Mandant AND prp.BelPosID = fbp.BelPosIDRessourcenliste
    INNER JOIN abaPpsRessourcenPosAnalysenMerkmale pam WITH(ReadUncommitted) 
    ON pam.Mandant = prp.Mandant AND pam.BelPosID = prp.BelPosID
WHERE fbp.Mandant = @Mandant AND fbp.BelID = @FaBelId";
            // Any id greater than 0 restricts the copy to that single position; 0 or a negative
            // value keeps all positions of the order.
            if (faBelPosId > 0) sql += " AND fbp.BelPosID = @FaBelPosId";
            // The NOT EXISTS guard skips characteristics already present on the position, so
            // repeated calls insert only missing rows instead of duplicates.
            sql += @" AND NOT EXISTS(
    SELECT 1 FROM abaPpsFaBelegePositionenAnalysenMerkmale pam2 WITH(ReadUncommitted)
    WHERE pam2.Mandant = fbp.Mandant AND pam2.BelID = fbp.BelID AND pam2.BelPosID = fbp.BelPosID AND pam2.MerkmalID = pam.MerkmalID)";

            // The parameter object carries FaBelPosId only when the SQL references it.
            if (faBelPosId > 0)
                GenericDeviceDapper.Execute(man.MainDevice, sql, new { Mandant = man.Id, FaBelId = faBelId, FaBelPosId = faBelPosId });
            else
                GenericDeviceDapper.Execute(man.MainDevice, sql, new { Mandant = man.Id, FaBelId = faBelId });
        }
        #endregion

        #region Lagerbestand

        /// <summary>
        /// Lagerbestand - alle übernehmen
        /// </summary>
        public static MengePositionItemCollection GetLagerBestand2(Mandant man, int faBelId, int faBelPosId
            , bool ignoreSperrLager, bool filterPpsFaAnalysen, bool analysenInToleranzOnly
            , int? minFreigabestatus = null)
        {
            // The int is narrowed to short before the enum cast, so 2 becomes the FreigabeStatus
            // with value 2. Null stays null and disables the status filter.
            FreigabeStatus? minStat = minFreigabestatus == null ? null : (FreigabeStatus?)(short)minFreigabestatus.Value;
            return GetLagerBestand(man, faBelId, faBelPosId, ignoreSperrLager, filterPpsFaAnalysen, analysenInToleranzOnly, minStat);
        }

        
        /// <summary>
        /// Lagerbestand - alle übernehmen
        /// </summary>
        public static MengePositionItemCollection GetLagerBestand(Mandant man, int faBelId, int faBelPosId
            , bool ignoreSperrLager, bool filterPpsFaAnalysen, bool analysenInToleranzOnly
            , FreigabeStatus? minFreigabestatus = null)
        {
            try
            {
                // The position must exist; its resource number and variant id decide which article
                // and stock are read.
                var fbPosition = man.MainDevice.Entities.PpsFaBelegePositionen.GetItem(faBelPosId, faBelId, man.Id, true);
                if (fbPosition == null) throw new OfficeLineException($"FA-Pos. '{faBelPosId}' nicht vorhanden.");
                var artikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, fbPosition.RessourceNummerValue, true);
                var artAusId = fbPosition.AuspraegungIDValue;

                MengePositionItemCollection bestand;
                // Only a Chargenpflicht of exactly 1 selects lot stock per shipping unit; any
                // other value reads ordinary stock.
                if (artikel.Chargenpflicht == 1)
                {
                    bestand = LagerbestandData.GetVersandeinheitenChargeBestand(man, artikel, artAusId, null, null, null, ignoreSperrLager);
                }
                else
                {
                    bestand = LagerbestandData.GetLagerBestand(man, artikel, artAusId, null, null, ignoreSperrLager);
                }

                // Collects each lot number once across all stock positions, since one lot can lie
                // in several storage places.
                var chargenList = bestand.SelectMany(x => x.Chargen).Select(c => c.Charge).Distinct().ToList();
                // chargenList2 holds the lots still remaining after each filter step and feeds the
                // status filter and the debug count.
                var chargenList2 = chargenList;

                if (filterPpsFaAnalysen)
                {
                    /* Wenn filterPpsFaAnalysen true ist, die Chargen, die keine freigegebenen Analysenwerte haben, aus den MengePositionen rauswerfen */
                    var chargenOk = GetPpsChargenAnalysenApproved(man, fbPosition.BelID, fbPosition.BelPosID, analysenInToleranzOnly, chargenList.ToArray());
                    // Stock positions are changed in place: rejected lots are removed and their
                    // base quantity recalculated.
                    chargenList2 = chargenOk.ToList();
                    foreach (var menge in bestand)
                    {
                        FilterChargenApproved(menge, chargenOk);
                    }
                }

                if (minFreigabestatus != null)
                {
                    // Lot master records are read only for lots that passed the analysis filter,
                    // so both filters combine as an intersection.
                    var chargenMinStatus = ChargeData.GetChargen(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel.Artikelnummer, artAusId, chargenList2.ToArray())
                        .ToList();
                    var chargenList3 = new List<ChargeItem>();
                    // Lots without a master record never appear in chargenMinStatus and are
                    // therefore removed as well.
                    chargenList3.AddRange(chargenMinStatus.Where(c => FreigabeStatusAllowed(c, minFreigabestatus)));
                    var chargenStrList = new List<string>();
                    chargenStrList.AddRange(chargenList3.Select(c =>c.Charge).Distinct());
                    chargenList2 = chargenStrList.ToList();
                    foreach (var menge in bestand)
                    {
                        FilterChargenApproved(menge, chargenStrList.ToArray());
                    }
                }

                // Only debug output; the returned stock already reflects all filters.
                Debug.Print(string.Format("GetLagerBestand - Anzahl geprüfter Chargen: {0}", chargenList2.Count));
                return bestand;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The exception is logged and rethrown with its original stack trace.
                throw;
            }
        }
        #endregion

        #region Chargen-Info

        /// <summary>
        /// ChargenInfo - alle übernehmen
        /// </summary>
        public static belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper.ChargenInfoList Get(Mandant man, int faBelId, int faBelPosId
            , bool ignoreSperrLager, bool filterPpsFaAnalysen, bool analysenInToleranzOnly)
        {
            try
            {
                var fbPosition = man.MainDevice.Entities.PpsFaBelegePositionen.GetItem(faBelPosId, faBelId, man.Id, true);
                var artikel = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, fbPosition.RessourceNummerValue, true);
                var artAusId = fbPosition.AuspraegungIDValue;

                // Passing FreigabeStatus.Leer as the minimum still filters. Lots with status Leer
                // or with no lot record are removed, and the remaining lots are compared with Leer
                // by enum value.
                var bestand = GetLagerBestand(man, faBelId, faBelPosId, ignoreSperrLager, filterPpsFaAnalysen, analysenInToleranzOnly, FreigabeStatus.Leer);
                var chargen = bestand.SelectMany(x => x.Chargen).Select(c => c.Charge).Distinct().ToList();

                var chargenInfoList = GetChargenInfo(man, artikel, artAusId, bestand, chargen.Distinct().ToArray());

                var chargenInfoList2 = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper.ChargenInfoList();
                // Drops lots whose letter status is "G"; letters F, S, U and blank pass.
                chargenInfoList2.AddRange(chargenInfoList.Where(FreigabeStatusAllowed));
                return chargenInfoList2;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ChargenInfo - alle übernehmen
        /// </summary>
        public static belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper.ChargenInfoList GetChargenInfo(Mandant man, ArtikelItem artikel, int auspraegungId, List<MengePositionItem> bestand, string[] inputChargen)
        {
            var chargenInfos = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper.ChargenInfoList();
            var chargenInfo = ChargeData.GetChargen(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel.Artikelnummer, auspraegungId, inputChargen).ToList();
            // Builds exactly one info row per input lot, in input order, even when no lot record
            // exists.
            foreach (var ch in inputChargen.ToArray())
            {
                var item = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper.ChargenInfo()
                {
                    PosType = 1,
                    Artikelnummer = artikel.Artikelnummer,
                    AuspraegungId = auspraegungId,
                    Charge = ch,
                    UserDefinedFields = new UserDefinedFieldCollection()
                };
                // Sums the lot's quantity over every stock position holding it, for example 5 in
                // one place and 3 in another gives 8.
                item.Bestand = bestand.Where(x => x.Chargen.Contains(ch)).Sum(x => x.Chargen[ch].Menge);
                item.Lagermengeneinheit = artikel.Lagermengeneinheit;
                item.Lagerplaetze.AddRange(bestand.Where(x => x.Chargen.Contains(ch)).Select(b => b.LagerPlatzId).ToList());
                // Defaults used when no lot record is found: status Leer and letter "U".
                item.FreigabeStatus = (int)FreigabeStatus.Leer;
                item.ChargeStatus = "U";

                // SingleOrDefault throws when two lot records share the same lot number.
                var chargeItem = chargenInfo.SingleOrDefault(x => x.Charge == ch);
                if (chargeItem != null)
                {
                    // Only Gesperrt, Freigegeben and Gestoppt change the letter. Any other status
                    // keeps "U", while FreigabeStatus below still takes the real value.
                    if (chargeItem.abaFreigabeStatus == FreigabeStatus.Gesperrt)
                        item.ChargeStatus = "G";
                    if (chargeItem.abaFreigabeStatus == FreigabeStatus.Freigegeben)
                        item.ChargeStatus = "F";
                    if (chargeItem.abaFreigabeStatus == FreigabeStatus.Gestoppt)
                        item.ChargeStatus = "S";

                    item.FreigabeStatus = (int)chargeItem.abaFreigabeStatus;
                    item.Verfallsdatum = chargeItem.Verfallsdatum;
                }

                item.Calculate();

                chargenInfos.Add(item);
            }

            return chargenInfos;
        }

        /// <summary>
        /// Used on info rows; only the letter status is checked, not the numeric status.
        /// </summary>
        private static bool FreigabeStatusAllowed(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Helper.ChargenInfo chInfo)
        {
            // wenn nicht gesetzt, ohne Einschränkung
            if (String.IsNullOrWhiteSpace(chInfo.ChargeStatus)) return true;

            // nur Chargen-Status 'F', 'S' und 'U' zulassen
            var allowed = new[] { "F", "S", "U" };
            return (allowed.Contains(chInfo.ChargeStatus));
        }

        /// <summary>
        /// Null means no restriction. Leer is always rejected, even when the minimum itself is
        /// Leer. Other values pass when their enum value is at least the minimum.
        /// </summary>
        private static bool FreigabeStatusAllowed(ChargeItem chargeItem, FreigabeStatus? minFreigabestatus)
        {
            if (minFreigabestatus == null) return true;
            if (chargeItem.abaFreigabeStatus == FreigabeStatus.Leer)
                return false;
            return chargeItem.abaFreigabeStatus >= minFreigabestatus;
        }
        #endregion

        /// <summary>
        /// Returns the subset of the given lots that passes the analysis check for this order
        /// position, keeping input order.
        /// </summary>
        private static string[] GetPpsChargenAnalysenApproved(Mandant man, int faBelId, int faBelPosId, bool inToleranzOnly, string[] chargen)
        {
            // Empty input returns immediately, so the IN @Charge list is never empty.
            if (chargen.Length == 0) return chargen;

            // When the tolerance SQL function does not exist in the database, no analysis
            // filtering happens and all lots are returned.
            if (!man.MainDevice.RealConnection().ObjectExists(man.MainDevice.RealTransaction(), "dalnoViaAnalysenWertInToleranz")) return chargen;

            // Matches analysis results to the characteristics stored on this order position, with
            // the characteristic type taken from abaAnalysenMerkmale. The result is limited to the
            // given lots, whose array Dapper expands for IN.
            const string sqlChargenOk = @"SELECT DISTINCT ca.charge
FROM abaPpsFaBelegePositionenAnalysenMerkmale pam with(readuncommitted)
INNER JOIN abaAnalysenMerkmale am with(readuncommitted)
  ON am.Mandant = pam.Mandant AND am.MerkmalID = pam.MerkmalID
INNER JOIN dalnoViaAnalysen ca with (readuncommitted)
  ON ca.Mandant = pam.Mandant AND ca.MerkmalID = pam.MerkmalID
WHERE pam.Mandant = @Mandant AND pam.BelID = @BelID AND pam.BelPosID = @BelPosID AND ca.Charge in @Charge";
            var sql = sqlChargenOk;
            // In tolerance-only mode the query finds lots with a passing value and no non-passing
            // value, and only those are kept. Otherwise it finds lots with any non-passing value and those are removed, so
            // lots with no results at all remain.
            if (inToleranzOnly)
            {
                // A function result of -1 counts as passing. The NOT EXISTS part rejects a lot if
                // any characteristic of this position gives a different result.
                sql += @" AND [dbo].[dalnoViaAnalysenWertInToleranz](ca.IstwertOperator, am.[Type], pam.[ToleranzAbsolutMinNum], pam.[ToleranzAbsolutMaxNum], ca.[IstwertNum], ca.[SollWertNum]
                    , pam.[ToleranzAbsolutMinText], pam.[ToleranzAbsolutMaxText], ca.[IstwertText], ca.[SollWertText]
                    , pam.[ToleranzAbsolutMinDate], pam.[ToleranzAbsolutMaxDate], ca.[IstwertDate], ca.[SollWertDate])
 = -1
 AND NOT EXISTS(
    SELECT 1 FROM abaPpsFaBelegePositionenAnalysenMerkmale pam3 with(readuncommitted)
    INNER JOIN abaAnalysenMerkmale am3 with(readuncommitted)
      ON am3.Mandant = pam3.Mandant AND am3.MerkmalID = pam3.MerkmalID
    INNER JOIN dalnoViaAnalysen ca3 with (readuncommitted)
      ON ca3.Mandant = pam3.Mandant AND ca3.MerkmalID = pam3.MerkmalID
    WHERE pam3.Mandant = pam.Mandant AND pam3.BelID = pam.BelID AND pam3.BelPosID = pam.BelPosID AND ca3.Charge = ca.Charge
    AND [dbo].[dalnoViaAnalysenWertInToleranz](ca3.IstwertOperator, am3.[Type], pam3.[ToleranzAbsolutMinNum], pam3.[ToleranzAbsolutMaxNum], ca3.[IstwertNum], ca3.[SollWertNum]
                    , pam3.[ToleranzAbsolutMinText], pam3.[ToleranzAbsolutMaxText], ca3.[IstwertText], ca3.[SollWertText]
                    , pam3.[ToleranzAbsolutMinDate], pam3.[ToleranzAbsolutMaxDate], ca3.[IstwertDate], ca3.[SollWertDate])
 != -1)";
            }
            else
            {
                // Selects lots with at least one result other than -1, which the caller then
                // removes.
                sql += @" AND [dbo].[dalnoViaAnalysenWertInToleranz](ca.IstwertOperator, am.[Type], pam.[ToleranzAbsolutMinNum], pam.[ToleranzAbsolutMaxNum], ca.[IstwertNum], ca.[SollWertNum]
                    , pam.[ToleranzAbsolutMinText], pam.[ToleranzAbsolutMaxText], ca.[IstwertText], ca.[SollWertText]
                    , pam.[ToleranzAbsolutMinDate], pam.[ToleranzAbsolutMaxDate], ca.[IstwertDate], ca.[SollWertDate])
 != -1";
            }

            var parameters = new
            {
                Mandant = man.Id,
                BelId = faBelId,
                BelPosId = faBelPosId,
                Charge = chargen,
            };
            // Returns the lot numbers found by the query; they are compared as exact strings
            // below.
            var chargen2Filter = GenericDeviceDapper.QueryString(man.MainDevice, sql, parameters, true).ToArray();

            if (inToleranzOnly)
            {
                return chargen.Where(c => chargen2Filter.Contains(c)).ToArray();
            }
            // Example: input A, B, C with the query returning B keeps A and C. A lot with no
            // analysis rows stays in the list.
            return chargen.Where(c => !chargen2Filter.Contains(c)).ToArray();
        }

        /// <summary>
        /// Mutates the given stock position and returns the same object.
        /// </summary>
        private static MengePositionItem FilterChargenApproved(MengePositionItem menge, string[] approvedChargen)
        {
            menge.Chargen.Remove(c => !approvedChargen.Contains(c.Charge));
            // The base quantity is rebuilt from the remaining lots: with lots of 4 and 6 and only
            // the first approved, MengeBasis becomes 4.
            menge.MengeBasis = menge.Chargen.Sum(c => c.Menge);
            return menge;
        }

    }
}
