/*
 * Finds articles in a chosen article-number and article-group range whose EAN fields match the run
 * mode, then either deletes those EANs or gives each empty field the next free EAN from the
 * client's number range. With method "Open" the constructor reads only the enable flags, which
 * ExecuteOpen computes from the license and the packaging-feature check and writes back into the
 * parameters. With method "Execute" it reads the user's selections, and ExecuteCreateDelete then
 * reads the rows of the query from buildRecordSource, which calls buildClause once per selected
 * source table or field. The outcome comes back through Cancel and CancelMessage: either the
 * range-exhausted warning or a count summary.
 */
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using Renlarex.Licensing.OfficeLine;
using LicenseService = Renlarex.Licensing.OfficeLine.LicenseService;
using belnetor.Sage100.Integration.BuildEngine;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration;
using System;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    public class ArtikelEANCreateDeleteManager
    {
        #region Options
        /// <summary>
        /// The result of GetNextFreeEAN is compared against this text; when they match, the number
        /// range has no EAN left and creation stops.
        /// </summary>
        private const string EndeNummernkreis = "<Ende Nummernkreis>";
        private Mandant _mandant;
        private string _artikelnummerVon;
        private string _artikelnummerBis;
        private string _artikelgruppeVon;
        private string _artikelgruppeBis;
        /// <summary>
        /// Filters only sources that have an AuspraegungID column: Artikel keeps rows with 0,
        /// Auspraegung keeps non-zero rows, and Beide adds no filter.
        /// </summary>
        private EANCreateDeleteVariantenModus _variantenModus;
        /// <summary>
        /// Switches the whole run between deleting and creating, adds the abaArtikelEAN source only
        /// when deleting, and selects which EAN filter buildClause appends.
        /// </summary>
        private bool _deleteEANNummer;
        /// <summary>
        /// Each packaging flag adds its own UNION branch over a field of ELBELORArtikel.
        /// </summary>
        private bool _rvbHandelseinheit;
        private bool _rvbPalette;
        private bool _rvbVerbrauchereinheit;
        /// <summary>
        /// Adds the branch that reads the EANNummer of ELBELORArtikelVarianten.
        /// </summary>
        private bool _standardEAN;
        /// <summary>
        /// The enable flags are filled only on the "Open" path and by ExecuteOpen;
        /// ExecuteCreateDelete does not read them.
        /// </summary>
        private bool _enableVariantenModus;
        private bool _enableRVBHandelseinheit;
        private bool _enableRVBPalette;
        private bool _enableRVBVerbrauchereinheit;
        /// <summary>
        /// Comes in from the constructor, is set to true when the number range runs out, and is
        /// checked on entry and on every row.
        /// </summary>
        private bool _cancel;
        private string _cancelMessage;

        public bool Cancel { get { return _cancel; } }
        public string CancelMessage { get { return _cancelMessage; } }

        #endregion

        #region Ctor
        /// <summary>
        /// The method text selects which parameter set is read. Any value other than "Open" or
        /// "Execute" reads nothing and leaves every field at its default, so buildRecordSource then
        /// yields the empty query.
        /// </summary>
        public ArtikelEANCreateDeleteManager(Mandant mandant, NamedParameters parameters, bool cancel, string method)
        {
            _mandant = mandant;
            _cancel = cancel;
            switch (method)
            {
                case "Open":
                    _enableVariantenModus = parameters.TryGetItem("_EnableVariantenModus").Value.ToBoolean();
                    _enableRVBPalette = parameters.TryGetItem("_EnableRVBPalette").Value.ToBoolean();
                    _enableRVBHandelseinheit = parameters.TryGetItem("_EnableRVBHandelseinheit").Value.ToBoolean();
                    _enableRVBVerbrauchereinheit = parameters.TryGetItem("_EnableRVBVerbrauchereinheit").Value.ToBoolean();
                    break;
                case "Execute":
                    _artikelnummerVon = parameters.TryGetItem("ArtikelnummerVon").Value.ToString();
                    _artikelnummerBis = parameters.TryGetItem("ArtikelnummerBis").Value.ToString();
                    _artikelgruppeVon = parameters.TryGetItem("ArtikelgruppeVon").Value.ToString();
                    _artikelgruppeBis = parameters.TryGetItem("ArtikelgruppeBis").Value.ToString();
                    // The numeric value is cast to the enum. A value that matches none of its
                    // cases adds no variant filter in buildClause, which is the same as Beide.
                    _variantenModus = (EANCreateDeleteVariantenModus)parameters.TryGetItem("VariantenModus").Value.ToInt16();
                    _deleteEANNummer = parameters.TryGetItem("DeleteEANNummer").Value.ToBoolean();
                    _rvbHandelseinheit = parameters.TryGetItem("RVBHandelseinheit").Value.ToBoolean();
                    _rvbPalette = parameters.TryGetItem("RVBPalette").Value.ToBoolean(); 
                    _rvbVerbrauchereinheit = parameters.TryGetItem("RVBVerbrauchereinheit").Value.ToBoolean();
                    _standardEAN = parameters.TryGetItem("StandardEAN").Value.ToBoolean();
                    break;
            }
        }
        #endregion Ctor

        #region OpenMethod
        public NamedParameters ExecuteOpen(NamedParameters parameters)
        {
            // The license option is stored in the field as well as returned through the
            // parameters.
            _enableVariantenModus = LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.AuspraegungFunktionalitaet);
            try
            {
                // All three packaging flags get this one value, so they are enabled or disabled
                // together.
                var enableRVB = BuildEngineFactory.HasRVB();

                // The flags are written back as the texts "TRUE" or "FALSE".
                parameters.TryGetItem("_EnableVariantenModus").Value = _enableVariantenModus ? "TRUE" : "FALSE";
                parameters.TryGetItem("_EnableRVBPalette").Value = enableRVB ? "TRUE" : "FALSE";
                parameters.TryGetItem("_EnableRVBHandelseinheit").Value = enableRVB ? "TRUE" : "FALSE";
                parameters.TryGetItem("_EnableRVBVerbrauchereinheit").Value = enableRVB ? "TRUE" : "FALSE";

                return parameters;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion OpenMethod

        #region ExecuteMethod
        public void ExecuteCreateDelete()
        {
            int userCount = 0;

            // If the run is already cancelled on entry, nothing is read and CancelMessage stays as
            // the constructor left it.
            if (_cancel)
                return;
            try
            {
                using (var reader = _mandant.MainDevice.GenericConnection.ExecuteReader(buildRecordSource()))
                {
                    // The loop ends through the break when Read returns false, because HasRows
                    // describes the whole result, not whether rows remain.
                    while (reader.HasRows)
                    {
                        if (!reader.Read())
                            break;

                        if (_cancel)
                            break;

                        // Each UNION branch selects its source field name as a text literal, so
                        // this value tells which table or field the row came from.
                        string EANFeldName = reader.GetString("EANFeldName");
                        string table = "ELBELORArtikel";
                        string keyField = "Artikelnummer";

                        // Only the standard and abaArtikelEAN rows carry the field name
                        // "EANNummer"; packaging rows keep table ELBELORArtikel with key
                        // Artikelnummer.
                        if (EANFeldName == "EANNummer")
                        {
                            // Builds the lookup condition for the variant's stored EAN: client,
                            // article and AuspraegungID of the current row.
                            string clause = string.Format("Mandant = {0}", _mandant.Id);
                            clause = clause + " AND Artikelnummer = " + reader.GetString("Artikelnummer").ToSqlString();
                            if (EANFeldName == "EANNummer")
                                clause += string.Format(" AND AuspraegungID = {0}", reader.GetInt32("AuspraegungID"));
                            // Rows named "EANNummer" are aimed at the variant table first;
                            // packaging rows keep ELBELORArtikel.
                            table = "ELBELORArtikelVarianten";

                            keyField = "Artikelnummer";

                            // If the row's EAN is not the variant's standard EAN, the row came from abaArtikelEAN.
                            // When deleting, it is redirected there, keyed by column Artikel.
                            if (_deleteEANNummer && _mandant.MainDevice.Lookup.GetString("EANNummer", "ELBELORArtikelVarianten", clause) != reader.GetString("EANNummer"))
                            {
                                if (_deleteEANNummer)
                                {
                                    table = "abaArtikelEAN";
                                    keyField = "Artikel";
                                }
                            }
                        }

                        //Eannummer löschen
                        if (_deleteEANNummer)
                        {
                            // The return value of DeleteEAN is added to the counter, so the
                            // summary counts what it reports, not the rows read.
                            userCount += EANFunctions.DeleteEAN(_mandant, keyField, reader.GetString("Artikelnummer"), reader.GetString("EANNummer"), reader.GetInt32("AuspraegungID"), table, EANFeldName);
                        }
                        else
                        {
                            //Eannummer anlegen
                            string ean = EANFunctions.GetNextFreeEAN(_mandant);
                            // The free number is fetched per row, so when the range runs out
                            // partway, the articles already handled keep their new EANs.
                            if (ean == EndeNummernkreis)
                            {
                                // Sets the message here and breaks. The code after the loop leaves
                                // _cancel and the message in place, so a caller sees that the
                                // range ran out.
                                _cancel = true;
                                _cancelMessage = @"Die max. Anzahl von zu vergebenen EAN-Nummern in diesem Nummernkreis ist erreicht.";
                                TraceLog.LogWarning(_cancelMessage);
                                break;
                            }
                            // In create mode, rows come only from the variant and packaging
                            // branches, because the abaArtikelEAN branch is added only when
                            // deleting.
                            userCount += EANFunctions.WriteEAN(_mandant, reader.GetString("Artikelnummer"), ean, reader.GetInt32("AuspraegungID"), table, EANFeldName);
                        }
                    }
                }

                // Returning here keeps the exhaustion warning from being overwritten by the count
                // summary below.
                if (_cancel)
                    return;
                _cancel = false;
                // On a normal end, CancelMessage holds a summary with the counted deletions or
                // creations, for example "Es wurden 0 EANNummern erzeugt." when no source was
                // selected.
                if (_deleteEANNummer)
                    _cancelMessage = string.Format("Es wurden {0} EANNummern gelöscht.", userCount);
                else
                    _cancelMessage = string.Format("Es wurden {0} EANNummern erzeugt.", userCount);
            }
            catch (Exception ex)
            {
                // The exception is logged before it is rethrown to the caller.
                TraceLog.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// Joins one SELECT per selected source with UNION. Each branch returns the same four
        /// columns, Artikelnummer, EANNummer, AuspraegungID and EANFeldName, so the branches line
        /// up. Each branch also joins ELBELORArtikelgruppen on client and the group keys, which
        /// keeps only articles with a matching group row. For example, with standard EAN and
        /// palette chosen in create mode, the query is the variant branch, then UNION, then the
        /// palette branch, then ORDER BY.
        /// </summary>
        private string buildRecordSource()
        {
            string clause = string.Empty;
            string table = string.Empty;
            string field = string.Empty;

            // EANNummer aus ELBELORArtikelVarianten
            if (_standardEAN)
            {
                table = "ELBELORArtikelVarianten";
                field = "EANNummer";
                clause = "SELECT ELBELORArtikel.Artikelnummer, " + table + "." + field + " AS EANNummer, " + table + ".AuspraegungID,";
                // The field name is emitted as a quoted text constant, which ExecuteCreateDelete
                // reads back as EANFeldName.
                clause = clause + " " + field.ToSqlString() + " AS EANFeldName";
                clause += " FROM ELBELORArtikel";
                clause += " INNER JOIN ELBELORArtikelgruppen";
                clause += " ON ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant";
                clause += " AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe";
                clause += " AND ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe";
                clause += " AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe";
                clause = clause + " INNER JOIN " + table;
                clause = clause + " ON ELBELORArtikel.Artikelnummer = " + table + ".Artikelnummer";
                clause = clause + " AND ELBELORArtikel.Mandant = " + table + ".Mandant";
                // Passes true so that the variant-mode filter applies to this table.
                clause = clause + " WHERE " + buildClause(table, field, true);
            }

            // EANNummer aus abaArtikelEAN
            if (_deleteEANNummer)
            {
                table = "abaArtikelEAN";
                field = "EANNummer";

                // The UNION is added only when the standard branch exists in front of this one;
                // the later branches test for a non-empty clause instead.
                if (_standardEAN)
                    clause += " UNION ";
                clause = clause + " SELECT ELBELORArtikel.Artikelnummer, " + table + "." + field + " AS EANNummer, " + table + ".AuspraegungID,";
                clause = clause + " " + field.ToSqlString() + " AS EANFeldName";
                clause += " FROM ELBELORArtikel";
                clause += " INNER JOIN ELBELORArtikelgruppen";
                clause += " ON ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant";
                clause += " AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe";
                clause += " AND ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe";
                clause += " AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe";
                clause = clause + " INNER JOIN " + table;
                // abaArtikelEAN names its article column Artikel, so the join and buildClause use
                // that column.
                clause = clause + " ON ELBELORArtikel.Artikelnummer = " + table + ".Artikel";
                clause = clause + " AND ELBELORArtikel.Mandant = " + table + ".Mandant";
                clause = clause + " WHERE " + buildClause(table, field, true);
            }

            // USER_EANPalette aus ELBELORArtikel
            if (_rvbPalette)
            {
                if (!string.IsNullOrEmpty(clause))
                    clause += " UNION ";
                table = "ELBELORArtikel";
                field = "USER_EANPalette";
                // Packaging fields have no variant, so the branch returns a constant 0 as
                // AuspraegungID, and ExecuteCreateDelete passes that 0 on.
                clause = clause + " SELECT ELBELORArtikel.Artikelnummer, " + table + "." + field + " AS EANNummer, 0 AS AuspraegungID,";
                clause = clause + " " + field.ToSqlString() + " AS EANFeldName";
                clause += " FROM ELBELORArtikel";
                clause += " INNER JOIN ELBELORArtikelgruppen";
                clause += " ON ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant";
                clause += " AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe";
                clause += " AND ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe";
                clause += " AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe";
                // Called without withAuspraegung because ELBELORArtikel is not filtered by
                // variant.
                clause = clause + " WHERE " + buildClause(table, field);
            }

            // USER_EANHandelseinheit aus ELBELORArtikel
            if (_rvbHandelseinheit)
            {
                if (!string.IsNullOrEmpty(clause))
                    clause += " UNION ";
                table = "ELBELORArtikel";
                field = "USER_EANHandelseinheit";
                clause = clause + " SELECT ELBELORArtikel.Artikelnummer, " + table + "." + field + " AS EANNummer, 0 AS AuspraegungID,";
                clause = clause + " " + field.ToSqlString() + " AS EANFeldName";
                clause += " FROM ELBELORArtikel";
                clause += " INNER JOIN ELBELORArtikelgruppen";
                clause += " ON ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant";
                clause += " AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe";
                clause += " AND ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe";
                clause += " AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe";
                clause = clause + " WHERE " + buildClause(table, field);
            }

            // USER_EANUnterVP aus ELBELORArtikel
            if (_rvbVerbrauchereinheit)
            {
                if (!string.IsNullOrEmpty(clause))
                    clause += " UNION ";
                table = "ELBELORArtikel";
                field = "USER_EANUnterVP";
                clause = clause + " SELECT ELBELORArtikel.Artikelnummer, " + table + "." + field + " AS EANNummer, 0 AS AuspraegungID,";
                clause = clause + " " + field.ToSqlString() + " AS EANFeldName";
                clause += " FROM ELBELORArtikel";
                clause += " INNER JOIN ELBELORArtikelgruppen";
                clause += " ON ELBELORArtikel.Mandant = ELBELORArtikelgruppen.Mandant";
                clause += " AND ELBELORArtikel.Artikelgruppe = ELBELORArtikelgruppen.Artikelgruppe";
                clause += " AND ELBELORArtikel.Hauptartikelgruppe = ELBELORArtikelgruppen.Hauptartikelgruppe";
                clause += " AND ELBELORArtikel.Vaterartikelgruppe = ELBELORArtikelgruppen.VaterArtikelgruppe";
                clause = clause + " WHERE " + buildClause(table, field);
            }

            // sort
            if (!string.IsNullOrEmpty(clause))
                clause += " ORDER BY ELBELORArtikel.Artikelnummer ";
            else
                clause += "SELECT 1 FROM ELBELORArtikel WHERE 1 = 2";

            return clause;
        }

        /// <summary>
        /// Builds the WHERE part for one source. It always restricts to the client, adds each bound
        /// that is not blank, optionally adds the variant filter, and ends with the EAN filter for
        /// the run mode.
        /// </summary>
        private string buildClause(string table, string field, bool withAuspraegung = false)
        {
            string keyField = string.Empty;
            string clause = string.Empty;
            // Only abaArtikelEAN keys articles by Artikel; every other table uses Artikelnummer.
            if (table == "abaArtikelEAN")
                keyField = "Artikel";
            else
                keyField = "Artikelnummer";

            clause = string.Format("{0}.Mandant = {1}", table, _mandant.Id);
            // Bounds compare as text, so "100" sorts before "99", and a range from "90" to "99"
            // leaves out "100".
            if (!String.IsNullOrWhiteSpace(_artikelnummerVon))
                clause = clause + " AND " + table + "." + keyField + " >= " + _artikelnummerVon.ToSqlString();
            if (!String.IsNullOrWhiteSpace(_artikelnummerBis))
                clause = clause + " AND " + table + "." + keyField + " <= " + _artikelnummerBis.ToSqlString();
            // The group bounds always apply to ELBELORArtikel.Artikelgruppe, whichever table is
            // the source.
            if (!string.IsNullOrWhiteSpace(_artikelgruppeVon))
                clause = clause + " AND ELBELORArtikel.Artikelgruppe >= " + _artikelgruppeVon.ToSqlString();
            if (!string.IsNullOrWhiteSpace(_artikelgruppeBis))
                clause = clause + " AND ELBELORArtikel.Artikelgruppe <= " + _artikelgruppeBis.ToSqlString();

            // The variant mode is applied only to tables that have an AuspraegungID column.
            // Packaging fields on ELBELORArtikel pass false.
            if (withAuspraegung)
            {
                switch (_variantenModus)
                {
                    case EANCreateDeleteVariantenModus.Artikel:
                        clause = clause + " AND " + table + ".AuspraegungID = 0";
                        break;
                    case EANCreateDeleteVariantenModus.Auspraegung:
                        clause = clause + " AND " + table + ".AuspraegungID <> 0";
                        break;
                    case EANCreateDeleteVariantenModus.Beide:
                        break;
                }
            }

            // When deleting, only non-null fields inside the client's EAN range are kept. The last
            // character is cut off and the rest is compared with the first 12 characters of the
            // range minimum and maximum. For a 13-digit EAN, the first 12 digits are compared; an
            // empty field becomes LEFT(field, 0). When creating, only NULL or empty fields are
            // selected for a new EAN.
            if (_deleteEANNummer)
            {
                clause = clause + " AND " + table + "." + field + " IS NOT NULL " +
                    " AND (LEFT(" + table + "." + field + ", CASE WHEN LEN(" + table + "." + field + ") > 0 THEN LEN(" + table + "." + field + ") - 1 ELSE 0 END) >= " + EANFunctions.EANNummernbereichMin(_mandant).Left(12).ToSqlString() + ") " +
                    " AND (LEFT(" + table + "." + field + ", CASE WHEN LEN(" + table + "." + field + ") > 0 THEN LEN(" + table + "." + field + ") - 1 ELSE 0 END) <= " + EANFunctions.EANNummernbereichMax(_mandant).Left(12).ToSqlString() + ") ";
            }
            else
                clause = clause + " AND (" + table + "." + field + " IS NULL OR " + table + "." + field + " = '')";
            return clause;
        }
        #endregion ExecuteMethod
    }
}
