/*
 * Builds and prints stock labels from a per-connection work table, tabaEtikettierungLagerbestand.
 * FillLagerbestandTempTable composes a three-part SQL query over stock per bin, per batch and per
 * serial number, filtered by the caller's ranges, and writes one row per result under the given
 * ConnID. LagerbestandMarkAll and LagerbestandUnMarkAll set IstEtikettDruck for every row of that
 * ConnID, and only rows marked -1 are counted or read back. LagerbestandEtikettendruckPreparePrint
 * turns the marked rows into label items, one per row and label config, and stores them under a
 * new print job. The ConnID ties all these calls together, so the table must be filled and marked
 * before the count or print methods return anything.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    /// <summary>
    /// Holds no state apart from the Mandant. Every query runs through that Mandant's MainDevice
    /// connection, so separate ConnID values keep callers' rows in the shared work table apart.
    /// </summary>
    public class MenuLagerbestandDruckenManager
    {
        #region Declarations

        /// <summary>
        /// Supplies the Mandant Id used in every filter, the connection and ambient transaction,
        /// the current user's name and the property setting read during print preparation.
        /// </summary>
        private readonly Mandant _mandant;

        #endregion

        public MenuLagerbestandDruckenManager(Mandant mandant)
        {
            _mandant = mandant;
        }

        /// <summary>
        /// Used as the prefix of the verbose trace entry written by
        /// GetEtikettendruckLagerbestandQuery.
        /// </summary>
        public string Name
        {
            get
            {
                return nameof(MenuLagerbestandDruckenManager);
            }
        }



        /// <summary>
        /// Replaces every work-table row of connId with a fresh stock selection. It deletes the old
        /// rows, builds the inner filter from the ranges and the outer filter from the sign and
        /// mode, reads the combined query, then inserts the results. All of this runs in one
        /// transaction, so a failure leaves the previous rows in place. negativeBestand acts as a
        /// sign multiplier in the outer filter, and modeChargeSerienNr selects which part of the
        /// union survives.
        /// </summary>
        public void FillLagerbestandTempTable(int connId, string artikelnummerVon, string artikelnummerBis, string artikelgruppeVon, string artikelgruppeBis, string lagerVon, string lagerBis, string lagerplatzVon, string lagerplatzBis, short negativeBestand, ChargeSerienNrModes modeChargeSerienNr)
        {
            // Becomes true only when this method opened the transaction. It decides whether this
            // method commits or rolls back, or whether the caller's ambient transaction is left
            // alone.
            Boolean bLocalTransaction = false;
            IDbConnection conn = _mandant.MainDevice.RealConnection();
            IDbTransaction trans = _mandant.MainDevice.RealTransaction();
            try
            {
                // A null ambient transaction means no outer unit of work exists, so the method
                // starts its own transaction on the same connection.
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    bLocalTransaction = true;
                }

                // vorherige Query aufräumen
                _mandant.MainDevice.RealConnection().Execute(String.Format("DELETE FROM tabaEtikettierungLagerbestand WHERE ConnID = {0}", connId), null, trans);
                
                // Innerer Teil der Query
                String inneClause = GetEtikettendruckLagerbestandInnerClause(artikelnummerVon, artikelnummerBis, artikelgruppeVon, artikelgruppeBis, lagerVon, lagerBis, lagerplatzVon, lagerplatzBis);

                // The outer clause filters the union's combined rows, whereas the inner clause is
                // copied into the WHERE of each of the three parts.
                String outerClause = GetEtikettendruckLagerbestandOuterClause(negativeBestand, modeChargeSerienNr);

                // The query already projects connId as ConnID and a row number as ID, so each item
                // maps straight onto a work-table row with no further assignment.
                List<EtikettendruckLagerbestandItem> etikettendruckLagerbestandItems = conn.QueryWithUserFields<EtikettendruckLagerbestandItem>(GetEtikettendruckLagerbestandQuery(connId, inneClause, outerClause), null, trans).ToList();

                // Turns each item into a parameter set. A single CommandDefinition carrying the
                // whole list makes Dapper run the insert statement once per set.
                List<DynamicParameters> resultList = new List<DynamicParameters>();
                etikettendruckLagerbestandItems.ForEach(p => resultList.Add(p.GetDynamicParameters()));

                List<CommandDefinition> commands = new List<CommandDefinition>();
                // When nothing matched, no insert is built, and the method ends with only the
                // delete applied.
                if(resultList.Count > 0)
                    commands.Add(new CommandDefinition(SqlBuilder.GetSqlInsertString<EtikettendruckLagerbestandItem>(conn, trans, "tabaEtikettierungLagerbestand"), resultList, trans));

                // All commands take the same transaction, so the delete and the inserts are
                // committed or rolled back together.
                commands.ForEach(c => conn.Execute(c));

                // A caller's transaction is not committed here. The caller stays responsible for
                // committing it.
                if (bLocalTransaction)
                    trans.Commit();

                // Cleared after the commit, so an exception raised after this point cannot trigger
                // a rollback of a transaction that was already committed.
                bLocalTransaction = false;
            }
            catch (Exception ex)
            {
                // Only a transaction opened by this method is rolled back. A caller's transaction
                // is left for the caller to handle, and the exception is rethrown in every case.
                if (bLocalTransaction)
                   trans.Rollback();

                throw ex;
            }
        }

        /// <summary>
        /// Builds the WHERE condition shared by the stock, batch and serial parts of the query. It
        /// always restricts rows to the current Mandant, then appends one range condition for each
        /// pair of bounds.
        /// </summary>
        private String GetEtikettendruckLagerbestandInnerClause(String artikelnummerVon, String artikelnummerBis, String artikelgruppeVon, String artikelgruppeBis, String lagerVon, String lagerBis, String lagerplatzVon, String lagerplatzBis)
        {
            // The Mandant Id is written straight into the SQL text, so this clause is the only
            // thing keeping other Mandants' stock out of all three parts.
            String clause = String.Format(" ELBELORLagerplatzbestaende.Mandant = {0}", _mandant.Id);
            // A range is applied only when both bounds are non-blank, and both bounds are
            // inclusive. For example, artikelnummerVon "A100" with a blank artikelnummerBis adds
            // no article filter at all, so every article is selected.
            if (!String.IsNullOrWhiteSpace(artikelnummerVon) && !String.IsNullOrWhiteSpace(artikelnummerBis))
                clause += " AND (ELBELORLagerplatzbestaende.Artikelnummer >= " + SqlStrings.ToSqlString(artikelnummerVon) + " AND ELBELORLagerplatzbestaende.Artikelnummer <= " + SqlStrings.ToSqlString(artikelnummerBis) + ")";
            
            if (!String.IsNullOrWhiteSpace(artikelgruppeVon) && !String.IsNullOrWhiteSpace(artikelgruppeBis))
                clause += "  AND (ELBELORArtikel.Artikelgruppe >= " + SqlStrings.ToSqlString(artikelgruppeVon) + " AND ELBELORArtikel.Artikelgruppe <= " + SqlStrings.ToSqlString(artikelgruppeBis) + ")";

            if (!String.IsNullOrWhiteSpace(lagerVon) && !String.IsNullOrWhiteSpace(lagerBis))
                clause += "  AND (ELBELORLagerplaetze.Lagerkennung >= " + SqlStrings.ToSqlString(lagerVon) + " AND ELBELORLagerplaetze.Lagerkennung <= " + SqlStrings.ToSqlString(lagerBis) + ")";

            if (!String.IsNullOrWhiteSpace(lagerplatzVon) && !String.IsNullOrWhiteSpace(lagerplatzBis))
                clause += "  AND (ELBELORLagerplaetze.Kurzbezeichnung >= " + SqlStrings.ToSqlString(lagerplatzVon) + " AND ELBELORLagerplaetze.Kurzbezeichnung <= " + SqlStrings.ToSqlString(lagerplatzBis) + ")";


            return clause;
        }

        /// <summary>
        /// Filters the union result by Mandant, by the mode tag that each part of the union sets on
        /// its rows (0, 1 or 2), and by the sign of the stock.
        /// </summary>
        private String GetEtikettendruckLagerbestandOuterClause(short negativeBestand, ChargeSerienNrModes modeChargeSerienNr)
        {
            // Bestand * negativeBestand > 0 keeps rows whose stock has the same sign as
            // negativeBestand. With 1, stock 5 gives 5 > 0 and is kept, while -3 is dropped. With
            // -1, -3 gives 3 > 0 and is kept. With 0, no row passes, and zero stock never passes.
            String clause = String.Format(" Mandant = {0} AND ModeChargeSerienNr = {1} AND Bestand * {2} > 0", _mandant.Id, (Int16)modeChargeSerienNr, negativeBestand);
            return clause;
        }

        /// <summary>
        /// Returns a SELECT over a union of three grouped parts. The first groups plain stock by
        /// article and variant with mode 0. The second groups batch quantities by batch with mode
        /// 1. The third lists serial numbers with mode 2 and a fixed Bestand of 1 each. innerClause
        /// goes into each part and outerClause filters the combined result.
        /// </summary>
        private String GetEtikettendruckLagerbestandQuery(int connId, String innerClause, String outerClause)
        {
            // Anzahl is CEILING(Bestand * Faktor) when StandardAnzahl is 0 or null, otherwise
            // StandardAnzahl. For example, Bestand 7 and Faktor 0.5 give CEILING(3.5) = 4, and
            // StandardAnzahl 10 gives 10. With no label-config row, Faktor defaults to 0, so
            // Anzahl is 0. SerializedField joins article, variant, batch or serial number when the
            // mode is above 0, and Anzahl with '#@#', then ends with '@#@', for example
            // A100#@#1#@#4@#@.
            String query = String.Format(@"SELECT  {0} AS ConnID, ROW_NUMBER() OVER(ORDER BY Artikelnummer ASC) AS ID, Mandant AS Mandant, Artikelnummer AS Artikelnummer, AuspraegungId AS AuspraegungId" +
                                     @", Matchcode AS Matchcode, Lagermengeneinheit AS Lagermengeneinheit, Chargenpflicht AS Chargenpflicht, Nachweispflicht AS Nachweispflicht, Bestand AS Bestand, Faktor AS Faktor, StandardAnzahl AS StandardAnzahl, ModeChargeSerienNr AS ModeChargeSerienNr, ChargeSerienNr AS ChargeSerienNr, CASE WHEN ISNULL(StandardAnzahl,0) = 0  THEN CAST(CEILING(Bestand * Faktor) AS int) WHEN ISNULL(StandardAnzahl,0) > 0 THEN CAST(StandardAnzahl AS int) END AS Anzahl, Bericht AS Bericht, Drucker AS Drucker
                                        , CASE WHEN ModeChargeSerienNr = 0 THEN  CAST(Artikelnummer AS varchar(31)) +'#@#' +  CAST(AuspraegungID AS varchar(3)) + '#@#' +  CAST(CASE WHEN ISNULL(StandardAnzahl,0) = 0  THEN CAST(CEILING(Bestand * Faktor) AS int) WHEN ISNULL(StandardAnzahl,0) > 0 THEN CAST(StandardAnzahl AS int) END AS VARCHAR(MAX)) + '@#@'  
                                          WHEN ModeChargeSerienNr > 0 THEN  CAST(Artikelnummer AS varchar(31)) +'#@#' +  CAST(AuspraegungID AS varchar(3)) + '#@#' +  CAST(ChargeSerienNr AS varchar(31)) + '#@#' +  CAST(CASE WHEN ISNULL(StandardAnzahl,0) = 0  THEN CAST(CEILING(Bestand * Faktor) AS int) WHEN ISNULL(StandardAnzahl,0) > 0 THEN CAST(StandardAnzahl AS int) END AS VARCHAR(MAX)) + '@#@'  END AS SerializedField
                                       FROM(
                                             SELECT ELBELORLagerplatzbestaende.Mandant, ELBELORLagerplatzbestaende.Artikelnummer, ELBELORLagerplatzbestaende.AuspraegungID, MIN(ELBELORArtikel.Matchcode + ' ' + ISNULL(ELBELORVariantenAnzeigeTexte.AuspraegungText, '')) AS Matchcode
                                             , MIN(ELBELORArtikel.Lagermengeneinheit) AS Lagermengeneinheit, MIN(ELBELORArtikel.Chargenpflicht) AS Chargenpflicht, MIN(ELBELORArtikel.Nachweispflicht) AS Nachweispflicht
                                             , MIN(ISNULL(abaArtikelEtikettenBerichtDrucker.Faktor, 0)) AS Faktor, MIN(ISNULL(abaArtikelEtikettenBerichtDrucker.Standardanzahl, 0)) AS StandardAnzahl
                                             , SUM(ELBELORLagerplatzbestaende.Bestand) AS Bestand, 0 AS ModeChargeSerienNr, NULL AS ChargeSerienNr
                                             , MIN(abaArtikelEtikettenBerichtDrucker.Bericht) AS Bericht, MIN(abaArtikelEtikettenBerichtDrucker.Drucker) AS Drucker
                                         FROM ELBELORLagerplatzbestaende WITH(READUNCOMMITTED)
                                             INNER JOIN ELBELORArtikel WITH(READUNCOMMITTED) ON ELBELORArtikel.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer
                                             INNER JOIN ELBELORVariantenAnzeigeTexte WITH(READUNCOMMITTED) ON ELBELORVariantenAnzeigeTexte.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORVariantenAnzeigeTexte.AuspraegungID = ELBELORLagerplatzbestaende.AuspraegungID
                                             INNER JOIN ELBELORLagerplaetze WITH(READUNCOMMITTED) ON ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID
                                             LEFT JOIN abaArtikelEtikettenBerichtDrucker WITH(READUNCOMMITTED) ON abaArtikelEtikettenBerichtDrucker.Mandant = ELBELORLagerplatzbestaende.Mandant AND abaArtikelEtikettenBerichtDrucker.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer AND abaArtikelEtikettenBerichtDrucker.AuspraegungID = ELBELORLagerplatzbestaende.AuspraegungID AND abaArtikelEtikettenBerichtDrucker.Kto is null
                                         WHERE {1}
                                         GROUP BY ELBELORLagerplatzbestaende.Mandant, ELBELORLagerplatzbestaende.Artikelnummer, ELBELORLagerplatzbestaende.AuspraegungID, ELBELORVariantenAnzeigeTexte.AuspraegungText
                                         UNION 
                                         SELECT ELBELORLagerplatzbestaende.Mandant, ELBELORLagerplatzbestaende.Artikelnummer, ELBELORLagerplatzbestaende.AuspraegungID, MIN(ELBELORArtikel.Matchcode + ' ' + ISNULL(ELBELORVariantenAnzeigeTexte.AuspraegungText, '')) AS Matchcode
                                             , MIN(ELBELORArtikel.Lagermengeneinheit) AS Lagermengeneinheit, MIN(ELBELORArtikel.Chargenpflicht) AS Chargenpflicht, MIN(ELBELORArtikel.Nachweispflicht) AS Nachweispflicht
                                             , MIN(ISNULL(abaArtikelEtikettenBerichtDrucker.Faktor, 0)) AS Faktor, MIN(ISNULL(abaArtikelEtikettenBerichtDrucker.Standardanzahl, 0)) AS StandardAnzahl
                                             , SUM(ELBELORLagerplatzbestaendeChargen.Menge) AS Bestand, 1 AS ModeChargeSerienNr, ELBELORLagerplatzbestaendeChargen.Charge AS ChargeSerienNr
                                             , MIN(abaArtikelEtikettenBerichtDrucker.Bericht) AS Bericht, MIN(abaArtikelEtikettenBerichtDrucker.Drucker) AS Drucker
                                         FROM ELBELORLagerplatzbestaende WITH(READUNCOMMITTED)
                                             INNER JOIN ELBELORLagerplatzbestaendeChargen WITH(READUNCOMMITTED) ON ELBELORLagerplatzbestaendeChargen.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplatzbestaendeChargen.BestandsID = ELBELORLagerplatzbestaende.BestandsID
                                             INNER JOIN ELBELORArtikel WITH(READUNCOMMITTED) ON ELBELORArtikel.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer
                                             INNER JOIN ELBELORVariantenAnzeigeTexte WITH(READUNCOMMITTED) ON ELBELORVariantenAnzeigeTexte.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORVariantenAnzeigeTexte.AuspraegungID = ELBELORLagerplatzbestaende.AuspraegungID
                                             INNER JOIN ELBELORLagerplaetze WITH(READUNCOMMITTED) ON ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID
		                                     LEFT JOIN abaArtikelEtikettenBerichtDrucker WITH(READUNCOMMITTED) ON abaArtikelEtikettenBerichtDrucker.Mandant = ELBELORLagerplatzbestaende.Mandant AND abaArtikelEtikettenBerichtDrucker.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer AND abaArtikelEtikettenBerichtDrucker.AuspraegungID = ELBELORLagerplatzbestaende.AuspraegungID AND abaArtikelEtikettenBerichtDrucker.Kto is null
                                         WHERE {1}
                                         GROUP BY ELBELORLagerplatzbestaende.Mandant, ELBELORLagerplatzbestaende.Artikelnummer, ELBELORLagerplatzbestaende.AuspraegungID, ELBELORLagerplatzbestaendeChargen.Charge, ELBELORVariantenAnzeigeTexte.AuspraegungText 
                                         UNION 
                                         SELECT ELBELORLagerplatzbestaende.Mandant, ELBELORLagerplatzbestaende.Artikelnummer, ELBELORLagerplatzbestaende.AuspraegungID, MIN(ELBELORArtikel.Matchcode + ' ' + ISNULL(ELBELORVariantenAnzeigeTexte.AuspraegungText, '')) AS Matchcode
                                             , MIN(ELBELORArtikel.Lagermengeneinheit) AS Lagermengeneinheit, MIN(ELBELORArtikel.Chargenpflicht) AS Chargenpflicht, MIN(ELBELORArtikel.Nachweispflicht) AS Nachweispflicht
                                             , MIN(ISNULL(abaArtikelEtikettenBerichtDrucker.Faktor,0)) AS Faktor, MIN(ISNULL(abaArtikelEtikettenBerichtDrucker.Standardanzahl,0)) AS StandardAnzahl
                                             , 1 AS Bestand, 2 AS ModeChargeSerienNr, ELBELORLagerplatzbestaendeSerienNr.Seriennummer AS ChargeSerienNr
                                             , MIN(abaArtikelEtikettenBerichtDrucker.Bericht) AS Bericht, MIN(abaArtikelEtikettenBerichtDrucker.Drucker) AS Drucker
                                            FROM ELBELORLagerplatzbestaende WITH(READUNCOMMITTED)
                                             INNER JOIN ELBELORLagerplatzbestaendeSerienNr WITH(READUNCOMMITTED) ON ELBELORLagerplatzbestaendeSerienNr.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplatzbestaendeSerienNr.BestandsID = ELBELORLagerplatzbestaende.BestandsID
                                             INNER JOIN ELBELORArtikel WITH(READUNCOMMITTED) ON ELBELORArtikel.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORArtikel.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer
                                             INNER JOIN ELBELORVariantenAnzeigeTexte WITH(READUNCOMMITTED) ON ELBELORVariantenAnzeigeTexte.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORVariantenAnzeigeTexte.AuspraegungID = ELBELORLagerplatzbestaende.AuspraegungID
                                             INNER JOIN ELBELORLagerplaetze WITH(READUNCOMMITTED) ON ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID
		                                     LEFT JOIN abaArtikelEtikettenBerichtDrucker WITH(READUNCOMMITTED) ON abaArtikelEtikettenBerichtDrucker.Mandant = ELBELORLagerplatzbestaende.Mandant AND abaArtikelEtikettenBerichtDrucker.Artikelnummer = ELBELORLagerplatzbestaende.Artikelnummer AND abaArtikelEtikettenBerichtDrucker.AuspraegungID = ELBELORLagerplatzbestaende.AuspraegungID AND abaArtikelEtikettenBerichtDrucker.Kto is null
                                         WHERE {1}
                                         GROUP BY ELBELORLagerplatzbestaende.Mandant, ELBELORLagerplatzbestaende.Artikelnummer, ELBELORLagerplatzbestaende.AuspraegungID, ELBELORLagerplatzbestaendeSerienNr.Seriennummer, ELBELORVariantenAnzeigeTexte.AuspraegungText ) AS InnerSql
                                       WHERE {2}", connId, innerClause, outerClause);

            // Logs the full SQL text, with connId and both clauses already substituted.
            TraceLog.LogVerbose(Name + ".GetEtikettendruckLagerbestandQuery: " + query);

            return query;
        }

        /// <summary>
        /// Builds the print job from the marked work-table rows of connId. The caller's report,
        /// printer and preview override the first label config, then one label item is created for
        /// every pair of marked row and config. The items are stored under a newly created job, and
        /// its Id is returned. A mode other than None, Chargen or SerialNumbers produces a job with
        /// no items.
        /// </summary>
        public Int32 LagerbestandEtikettendruckPreparePrint(int connId, String bericht, String drucker, Boolean vorschau, ChargeSerienNrModes chargeSerienNrMode)
        {
            // The property value is passed unchanged as both gebinde arguments of
            // DruckArtikelItem.Get below.
            String gebinde = ConversionHelper.ToString(_mandant.PropertyManager.GetValue(250200303));
            String benutzer = ConversionHelper.ToString(_mandant.Benutzer.Name);

            List<DruckArtikelItem> artikelCollection = new List<DruckArtikelItem>();
            // Used only as the source of Get. Each Get result replaces this reference before it is
            // configured and added to the collection.
            DruckArtikelItem druckArtikelItem = new DruckArtikelItem(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());

            // Reads the label configs for this Mandant and user in Werkstatt mode for article
            // labels. An empty list means the loops below add no items.
            var configs = EtikettConfigData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, benutzer, EtikettModes.Werkstatt, EtikettTypen.Artikel).ToList();

            if (configs == null)
                configs = new List<EtikettConfig>();

            // Report, printer and preview are set only on the first config; any further configs
            // keep their stored values. If no config is found, nothing is set here.
            if (configs.Count > 0)
            {
                configs.FirstOrDefault().Report = bericht;
                configs.FirstOrDefault().Printer = drucker;
                configs.FirstOrDefault().Preview = vorschau;
                configs.FirstOrDefault().StapelDruck = false;
            }

            // None reads article and variant rows. The batch and serial modes read rows that also
            // carry the batch or serial number.
            if (chargeSerienNrMode == ChargeSerienNrModes.None)
            {
                VariantenItemCollection col = FillVariantenCollection(connId);

                // Outer loop over the rows, inner loop over the configs. Two marked rows and two
                // configs therefore add four items.
                foreach (var variant in col)
                {
                    foreach (var config in configs)
                    {
                        // The same config object gets a new Anzahl on every pass, taken from the
                        // row's Anzahl column. It is handed to SetDruckConfig right after this
                        // assignment.
                        config.Anzahl = variant.Menge;
                        druckArtikelItem = druckArtikelItem.Get(_mandant, variant, benutzer, gebinde, gebinde, true, EtikettModes.Werkstatt);
                        druckArtikelItem.SetDruckConfig(config);
                        artikelCollection.Add(druckArtikelItem);
                    }
                }
            }
            else if (chargeSerienNrMode == ChargeSerienNrModes.SerialNumbers || chargeSerienNrMode == ChargeSerienNrModes.Chargen)
            {
                // The mode is passed on, so that batch rows get their batch duty and expiry date
                // and serial rows get their proof duty.
                ChargeSerienNrItemCollection col = FillChargenSeriennummernCollection(connId, chargeSerienNrMode);

                foreach (var csrItem in col)
                {
                    foreach (var config in configs)
                    {
                        // Menge comes from the integer Anzahl column of the work table, so this
                        // cast loses no whole-label count.
                        config.Anzahl = (int)csrItem.Menge;                        
                        druckArtikelItem = druckArtikelItem.Get(_mandant, csrItem, benutzer, gebinde, gebinde, true, EtikettModes.Werkstatt);
                        druckArtikelItem.SetDruckConfig(config);
                        artikelCollection.Add(druckArtikelItem);
                    }
                }
            }

            // Set up for Werkstatt mode under the current user. Its DruckEtiketten list is flagged
            // as printed below, before the items are inserted.
            EtikettenDruckManager manager = new EtikettenDruckManager(_mandant, benutzer, EtikettModes.Werkstatt, false);
            manager.Initialize(true);

            // Creates the job record whose Id links every inserted label item and becomes this
            // method's return value.
            DruckJobItem druckJobItem = DruckJobData.Create(_mandant.Id, benutzer);

            // setze print flag IstGedruckt
            manager.DruckEtiketten.ForEach(p => p.IstGedruckt = true);

            // Writes every collected item under connId and the new job, using the ambient
            // transaction if one exists.
            EtikettenDruckData.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), connId, _mandant.Id, artikelCollection, druckJobItem);

            int druckJob = druckJobItem.Id;

            return druckJob;
        }

        /// <summary>
        /// Counts only rows of this Mandant and connId whose IstEtikettDruck is -1, the value
        /// LagerbestandMarkAll sets. Unmarked rows and rows of other connections are not counted.
        /// </summary>
        public Int32 LagerbestandEtikettendruckPrepareEinzeldruckGetRecordCount(int connId)
        {
            // deferredQuery für Progressbar
            String queryCount = "SELECT COUNT(*) " +
                                " FROM tabaEtikettierungLagerbestand WITH(READUNCOMMITTED)" +
                                String.Format(" WHERE Mandant = {0} AND ConnID = {1} AND IstEtikettDruck = -1", _mandant.Id, connId);

            try
            {
                // Runs outside any ambient transaction. COUNT(*) always returns one row, so the
                // result is 0 when nothing is marked.
                int ret = _mandant.MainDevice.RealConnection().Query<int>(queryCount).FirstOrDefault();
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Reads the marked rows of connId into article, variant and quantity items, where Menge is
        /// the precomputed Anzahl. It feeds the None branch of
        /// LagerbestandEtikettendruckPreparePrint.
        /// </summary>
        private VariantenItemCollection FillVariantenCollection(int connId)
        {
            // befüllt die Variantencollection, um Artikel und Auspraegungen und die zugehörigen Mengen zu gewährleisten
            VariantenItemCollection variantenCol = new VariantenItemCollection();
            String query = "SELECT Artikelnummer, AuspraegungId, Anzahl AS Menge " +
                           " FROM tabaEtikettierungLagerbestand WITH(READUNCOMMITTED)" +
                           String.Format(" WHERE Mandant = {0} AND ConnID = {1} AND IstEtikettDruck = -1", _mandant.Id, connId);

            try
            {
                // Each result is copied into a new VariantenItem holding only these three fields,
                // and the collection keeps the database row order.
                List<VariantenItem> resultList = _mandant.MainDevice.RealConnection().QueryWithUserFields<VariantenItem>(query).ToList();
                resultList.ForEach(p => variantenCol.Add(new VariantenItem() { Artikelnummer = p.Artikelnummer, AuspraegungId = p.AuspraegungId, Menge = p.Menge }));
                return variantenCol;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Reads the marked rows of connId and enriches each one for the given mode. Chargen adds
        /// the article's batch duty and the batch's expiry date, and SerialNumbers adds the
        /// article's proof duty. Any other mode returns an empty collection.
        /// </summary>
        private ChargeSerienNrItemCollection FillChargenSeriennummernCollection(int connId, ChargeSerienNrModes modeChargeSerienNr)
        {
            // befüllt die Charge/Seriennr Collection, um Artikel und Auspraegungen und die zugehörigen Mengen zu gewährleisten            
            ChargeSerienNrItemCollection chargenSerienNrCol = new ChargeSerienNrItemCollection();
            String query = "SELECT Artikelnummer, AuspraegungId, Anzahl AS Menge, ChargeSerienNr " +
                           " FROM tabaEtikettierungLagerbestand WITH(READUNCOMMITTED)" +
                           String.Format(" WHERE Mandant = {0} AND ConnID = {1} AND IstEtikettDruck = -1", _mandant.Id, connId);

            try
            {
                List<ChargeSerienNrItem> resultList = _mandant.MainDevice.RealConnection().QueryWithUserFields<ChargeSerienNrItem>(query).ToList();
                // The mode is not part of the SQL filter, because FillLagerbestandTempTable
                // already stored only rows of the chosen mode for this connId.
                if (modeChargeSerienNr == ChargeSerienNrModes.Chargen)
                {
                    // Runs one article lookup and one expiry-date lookup for each row. The expiry
                    // date is looked up in ELBELORChargen by Mandant, article and batch.
                    resultList.ForEach(p => chargenSerienNrCol.Add(new ChargeSerienNrItem()
                    {
                        Artikelnummer = p.Artikelnummer, AuspraegungId = p.AuspraegungId, Menge = p.Menge, ChargeSerienNr = p.ChargeSerienNr,
                        ChargeSerienNrModus = modeChargeSerienNr, Chargenpflicht = _mandant.MainDevice.Entities.Artikel.GetItem(p.Artikelnummer, _mandant.Id).ChargenpflichtValue,
                    Verfallsdatum = _mandant.MainDevice.GenericConnection.Lookup.GetDateTime("Verfallsdatum", "ELBELORChargen WITH(READUNCOMMITTED)", String.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}", _mandant.Id, SqlStrings.ToSqlString(p.Artikelnummer), SqlStrings.ToSqlString(p.ChargeSerienNr)))
                    }));
                }
                else if (modeChargeSerienNr == ChargeSerienNrModes.SerialNumbers)
                {
                    // Serial rows need only the article's proof duty. No expiry date is looked up
                    // here.
                    resultList.ForEach(p => chargenSerienNrCol.Add(new ChargeSerienNrItem()
                    {
                        Artikelnummer = p.Artikelnummer, AuspraegungId = p.AuspraegungId, Menge = p.Menge, ChargeSerienNr = p.ChargeSerienNr,
                        ChargeSerienNrModus = modeChargeSerienNr, Nachweispflicht = _mandant.MainDevice.Entities.Artikel.GetItem(p.Artikelnummer, _mandant.Id).NachweispflichtValue
                    }));
                }

                // Rows keep the order returned by the query. Each row holds a label count of its
                // own in Menge.
                return chargenSerienNrCol;
            }
            catch (Exception ex)
            {
                throw ex;
            }            
        }

        /// <summary>
        /// Sets IstEtikettDruck to -1 for every row of connId, which makes all of them visible to
        /// the count and print preparation methods. Unlike those methods, this update does not
        /// filter by Mandant.
        /// </summary>
        public void LagerbestandMarkAll(int connId)
        {
            // setzt alle etiketten als drucken gewünscht
            try
            {
                // Runs through MainDevice.Execute rather than the raw connection used by the fill
                // method.
                _mandant.MainDevice.Execute(String.Format("UPDATE tabaEtikettierungLagerbestand SET IstEtikettDruck = -1 WHERE ConnID = {0}", connId));
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Sets IstEtikettDruck to 0 for every row of connId, so the count returns 0 and print
        /// preparation finds no rows until rows are marked again.
        /// </summary>
        public void LagerbestandUnMarkAll(int connId)
        {
            // setzt alle etiketten als drucken NICHT gewünscht
            try
            {
                // Any value other than -1 hides the row from the count and print preparation
                // methods. Like LagerbestandMarkAll, this update does not filter by Mandant.
                _mandant.MainDevice.Execute(String.Format("UPDATE tabaEtikettierungLagerbestand SET IstEtikettDruck = 0 WHERE ConnID = {0}", connId));
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
