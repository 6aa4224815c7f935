/*
 * Builds the rows of a real-time business process that lists account-article records
 * (KontoArtikelItem), either by replaying the ID list stored for a document-entry ID or by
 * filtering on account and article parameters. GetData reads the custom parameters and picks one
 * of the two ReadKtoArtikel overloads. Both overloads start a new RowSet with the caller's columns
 * and hand each record to FillDataRow, which copies its fields and adds matchcode and variant
 * lookups. Errors are written to TraceLog and rethrown. The total line is an empty row, and
 * Prepare and ValidateResult do nothing.
 */
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Data;
using Renlarex.Core.Logic;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.BusinessProcesses
{
    public class PositionKontoArtikelInfo : BusinessProcessBase
    {
        protected override RowSet GetData(RowSet rows)
        {
            try
            {
                // A missing parameter is handled as null, which is why the later reads go through
                // ?.
                var prmKtoArt = this.CustomParameters.TryGetItem("KtoArt");
                var prmLand = this.CustomParameters.TryGetItem("Land");
                var prmKtoGruppe = this.CustomParameters.TryGetItem("KtoGruppe");
                var prmKonto = this.CustomParameters.TryGetItem("Kto");
                var prmArtikelgruppeVon = this.CustomParameters.TryGetItem("ArtikelgruppeVon");
                var prmArtikelgruppeBis = this.CustomParameters.TryGetItem("ArtikelgruppeBis");
                var prmArtikelnummer = this.CustomParameters.TryGetItem("Artikelnummer");
                var prmAuspraegungID = this.CustomParameters.TryGetItem("AuspraegungID");
                var prmLiefertermin = this.CustomParameters.TryGetItem("Liefertermin");
                var prmBelegdatum = this.CustomParameters.TryGetItem("Belegdatum");
                var prmMenge = this.CustomParameters.TryGetItem("Menge");
                var prmMengeBasis = this.CustomParameters.TryGetItem("MengeBasis");
                var prmMengeHandel = this.CustomParameters.TryGetItem("MengeHandel");
                var prmBelegErfassungId = this.CustomParameters.TryGetItem("KontoArtikelErfassungsId");
                // If KontoArtikelErfassungsId is present, it alone decides the result and every
                // filter parameter below is ignored.
                if (prmBelegErfassungId != null)
                {
                    int belegErfassungsId = prmBelegErfassungId.Value.ToInt32();
                    var kontoArtikelIdListe = TmpBelegeKontoArtikelData.GetList(this.Mandant, belegErfassungsId, null).ToList();
                    // Joins the KontoArtikelIdText of every temp entry with ';' into one string,
                    // so the ID-list overload can split it again. For example, entries "3" and "9"
                    // give "3;9".
                    var kontoArtikelIdListeText = string.Join(";", kontoArtikelIdListe.Select(p => p.KontoArtikelIdText));
                    // Takes the first positive KontoArtikelIdSelected. FirstOrDefault yields 0
                    // when no entry has a positive value.
                    var kontoArtikelSelectedId = kontoArtikelIdListe.Where(p => p.KontoArtikelIdSelected > 0).Select(p => p.KontoArtikelIdSelected).FirstOrDefault();
                    return ReadKtoArtikel(this.Mandant, rows, kontoArtikelIdListeText, kontoArtikelSelectedId);
                }
                else 
                {
                    // Missing parameters reach ConversionHelper as null, so the ID and date values
                    // for that case come from ConversionHelper.
                    return ReadKtoArtikel(this.Mandant, rows, 
                        prmKtoArt?.Value, prmLand?.Value, prmKtoGruppe?.Value, prmKonto?.Value,
                        prmArtikelgruppeVon?.Value, prmArtikelgruppeBis?.Value, prmArtikelnummer?.Value,
                        ConversionHelper.ToInt32(prmAuspraegungID?.Value), ConversionHelper.ToDateTime(prmLiefertermin?.Value));
                }

            }
            catch (Exception ex)
            {
                // A bare throw keeps the original stack trace after logging.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns an empty Row, so the process shows no totals.
        /// </summary>
        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            Row row = new Row();

            return row;
        }

        protected override string Name
        {
            get { return "PositionKontoArtikelInfo"; }
        }

        protected override void Prepare()
        {
        }

        protected override void ValidateResult(BusinessProcessResult result)
        {
        }

        #region Methods

        /// <summary>
        /// Splits the ';' text and loads each ID with KontoArtikelData.GetItem, in text order.
        /// RemoveEmptyEntries drops segments from doubled or trailing separators, so "3;;9;" loads
        /// IDs 3 and 9. A duplicated ID gives a duplicated row, and empty text gives an empty
        /// RowSet.
        /// </summary>
        private static RowSet ReadKtoArtikel(Mandant man, RowSet rows, string idListText, int idSelected)
        {
            try
            {
                // The new set reuses the incoming Columns, so the keys written by FillDataRow
                // match the caller's layout.
                var newRowSet = new RowSet() { Columns = rows.Columns };
                var listStr = idListText.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries).ToList();
                var listInt = listStr.Select(ConversionHelper.ToInt32).ToList();
                listInt.ForEach(id =>
                {
                    var p = KontoArtikelData.GetItem(man, id);
                    var newRow = new Row();
                    // Only the item whose Id equals idSelected is forced to IstBetroffen = true.
                    // Every other item keeps the value it was loaded with.
                    if (p.Id == idSelected) p.IstBetroffen = true;
                    FillDataRow(man, p, newRow);
                    newRowSet.Add(newRow);
                });
                return newRowSet;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Passes every filter straight to KontoArtikelData.GetList and maps the results in the
        /// order they come back. IstBetroffen is not changed here.
        /// </summary>
        private static RowSet ReadKtoArtikel(Mandant man, RowSet rows, string ktoArt, string land, string ktoGruppe, string kto, 
            string artikelgruppeVon, string artikelgruppeBis, string artikelnummer, int auspraegungId, DateTime liefertermin)
        {
            try
            {
                var newRowSet = new RowSet() { Columns = rows.Columns };
                var kontoArtList = KontoArtikelData.GetList(man, ktoArt, land, ktoGruppe, kto, artikelgruppeVon, artikelgruppeBis, artikelnummer, auspraegungId, liefertermin).ToList();
                kontoArtList.ForEach(p =>
                {
                    var newRow = new Row();
                    FillDataRow(man, p, newRow);
                    newRowSet.Add(newRow);
                });
                return newRowSet;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Copies the item's fields into the row by column name. KtoMatchcode is written only for a
        /// non-blank Kto, and Artikelmatchcode and Variante only for a non-blank Artikelnummer, so
        /// in other cases those keys stay unset. With ?., an account or article that is not found
        /// gives a null matchcode.
        /// </summary>
        private static void FillDataRow(Mandant man, KontoArtikelItem p, Row newRow)
        {
            newRow["Id"] = p.Id;
            newRow["IstBetroffen"] = p.IstBetroffen;
            newRow["Modus"] = p.Modus;
            newRow["KtoArt"] = p.KtoArt;
            newRow["Landgruppe"] = p.Landgruppe;
            newRow["Land"] = p.Land;
            newRow["KtoGruppe"] = p.KtoGruppe;
            newRow["Kto"] = p.Kto;
            if (!string.IsNullOrWhiteSpace(p.Kto))
                newRow["KtoMatchcode"] = man.MainDevice.Entities.Kontokorrent.GetItem(p.Kto, man.Id)?.Matchcode;
            newRow["ArtikelgruppeVon"] = p.ArtikelgruppeVon;
            newRow["ArtikelgruppeBis"] = p.ArtikelgruppeBis;
            newRow["Artikelnummer"] = p.Artikelnummer;
            newRow["AuspraegungID"] = p.AuspraegungId;
            if (!string.IsNullOrWhiteSpace(p.Artikelnummer))
            {
                newRow["Artikelmatchcode"] = man.MainDevice.Entities.Artikel.GetItem(p.Artikelnummer, man.Id)?.MatchcodeValue;
                // A null AuspraegungId is passed as 0.
                newRow["Variante"] = man.WawiMethods.GetArtikelVariantenText(p.AuspraegungId ?? 0);
            }
            newRow["DatumVon"] = p.DatumVon;
            newRow["DatumBis"] = p.DatumBis;
            newRow["Unbefristet"] = p.Unbefristet;
            newRow["LiefermengeMaximal"] = p.LiefermengeMaximal;
            newRow["Registriernummer"] = p.Registriernummer;
            newRow["Kommentar"] = p.Kommentar;
            newRow["Aktiv"] = p.Aktiv;
            newRow["MeldungModus"] = p.MeldungModus;
            newRow["MeldungEmailAdresse"] = p.MeldungEmailAdresse;
            newRow["Selektivitaet"] = p.Selektivitaet;
        }

        #endregion
    }
}
