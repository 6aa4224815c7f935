/*
 * Prepares the DAO print tables for one document's additional costs and creates those tables when
 * they are absent. PrintPrepareBeleg first validates the tables through the add-in and picks one
 * position index for the whole run. It then writes each cost item, followed by its split items,
 * through the item and split helpers. PrintCreateZusatzkostenTables looks up each table in
 * TableDefs and, when the lookup fails, runs the matching CREATE TABLE through the add-in's
 * Database.
 */
using System;
using System.Text;
using DAO;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Print.PrintAddin
{
    public static class ZusatzkostenPrintHelper
    {
        public static bool PrintPrepareBeleg(Mandant man, ZusatzkostenCollection zk, Beleg beleg,
                        ZusatzkostenPrintAddIn printAddIn, int printIndex)
        {
            bool returnValue = true;

            // If the tables are missing, nothing is written and false is returned.
            if (printAddIn.ValidateTables() == false)
                return false;

            int maxPosIndex;
            // A positive printIndex from the caller is used as is; otherwise GetMaxPrintIndex(0)
            // supplies the index. Every row of this run gets the same ID, so printIndex 7 gives ID
            // 7 to all items and splits.
            if (printIndex > 0)
                maxPosIndex = printIndex;
            else
                maxPosIndex = printAddIn.GetMaxPrintIndex(0);

            for (int i = 0; i <= zk.Count - 1; i++)
            {
                ZusatzkostenItem z = zk[i];
                // returnValue gates every write. After the first helper returns false, the loops
                // keep iterating but write nothing more, and false is returned. An empty
                // collection returns true with no rows written.
                if (returnValue)
                    returnValue = ZusatzkostenItemPrintHelper.PrintPrepareBeleg(man, z, printAddIn, beleg, maxPosIndex);
                if (returnValue)//Split
                {
                    // Splits are written right after their parent item.
                    for (int ii = 0; ii <= z.ZusatzkostenSplit.Count - 1; ii++)
                    {
                        ZusatzkostenSplitItem zSplitItem = z.ZusatzkostenSplit[ii];
                        if (returnValue)
                            returnValue = ZusatzkostenSplitItemPrintHelper.PrintPrepareBeleg(man, zSplitItem, printAddIn, beleg, maxPosIndex);
                    }
                }
            }
            return returnValue;
        }

        public static bool PrintCreateZusatzkostenTables(Mandant man, ZusatzkostenPrintAddIn printAddIn)
        {
            try
            {
                TableDef tfdf = null;
                // Refreshing first lets the lookups see tables created since the collection was
                // last read.
                printAddIn.DbTarget.TableDefs.Refresh();

                // A lookup that throws leaves tfdf null, which is read as a missing table.
                try { tfdf = printAddIn.DbTarget.TableDefs["abaTblPrintZusatzkosten"]; }
                catch (Exception) { }
                if (tfdf == null)
                    ZusatzkostenPrintHelper.PrintCreateTableZusatzkosten(printAddIn);

                // Reset to null so that a value left from the first lookup cannot make a missing
                // split table look present.
                tfdf = null;
                try { tfdf = printAddIn.DbTarget.TableDefs["abaTblPrintZusatzkostenSplit"]; }
                catch (Exception) { };
                if (tfdf == null)
                    ZusatzkostenPrintHelper.PrintCreateTableZusatzkostenSplit(printAddIn);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Failures are logged and then rethrown, so the caller still sees them. True is
                // returned only when both tables exist or were created.
                throw;
            }
        }

        private static void PrintCreateTableZusatzkosten(ZusatzkostenPrintAddIn printAddIn)
        {
            try
            {
                StringBuilder SQL = new StringBuilder();

                SQL.AppendFormat("CREATE TABLE {0} ", "abaTblPrintZusatzkosten");
                SQL.Append(" (");
                // These are Jet DDL types: LONG for 32-bit integers, SHORT for 16-bit integers (so
                // DruckIndex holds at most 32767), and CURRENCY for amounts.
                SQL.Append(" ConnID LONG NOT NULL");
                SQL.Append(", ID LONG NOT NULL");
                SQL.Append(", InfodruckId LONG NOT NULL");
                SQL.Append(", InfodruckDatum DATETIME NOT NULL");
                SQL.Append(", DruckIndex SHORT NOT NULL");
                SQL.Append(", BelID LONG NULL");
                SQL.Append(", ZusatzkostenID LONG NULL");
                SQL.Append(", Kostenart varchar(20) NULL");
                SQL.Append(", Bezeichnung varchar(50) NULL");
                SQL.Append(", GesamtBetragEW CURRENCY NULL");
                SQL.Append(", UmlageBasis CURRENCY NULL");
                SQL.Append(", UmlageBasisME varchar(5) NULL");
                SQL.Append(", Umlageverfahren SHORT NULL");
                SQL.Append(", UmlageverfahrenBezeichnung varchar(50) NULL");
                SQL.Append(", Preisfindung SHORT NULL");
                SQL.Append(", Betrag CURRENCY NULL");
                SQL.Append(", Prozentsatz CURRENCY NULL");
                SQL.Append(", Kreditor varchar(20) NULL");
                SQL.Append(", KreditorBezeichnung varchar(50) NULL");
                SQL.Append(", Sachkonto varchar(20) NULL");
                SQL.Append(", Gegenkonto varchar(20) NULL");
                SQL.Append(", Prioritaet SHORT NULL");
                SQL.Append(", Wkz varchar(3) NULL");
                SQL.Append(", Rechnungskostenart varchar(20) NULL");

                // The five NOT NULL columns form the primary key, so two rows may share an ID only
                // if ConnID, InfodruckId, InfodruckDatum or DruckIndex differs.
                SQL.AppendFormat(", CONSTRAINT PK_{0} PRIMARY KEY(ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex)", "abaTblPrintZusatzkosten");
                SQL.Append(");");

                // dbFailOnError makes Execute raise an error when the statement fails. Refreshing
                // afterwards puts the new table into TableDefs.
                printAddIn.DbTarget.Execute(SQL.ToString(), RecordsetOptionEnum.dbFailOnError);
                printAddIn.DbTarget.TableDefs.Refresh();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        private static void PrintCreateTableZusatzkostenSplit(ZusatzkostenPrintAddIn printAddIn)
        {
            try
            {
                StringBuilder SQL = new StringBuilder();

                SQL.AppendFormat("CREATE TABLE {0} ", "abaTblPrintZusatzkostenSplit");
                SQL.Append(" (");
                SQL.Append(" ConnID LONG NOT NULL");
                SQL.Append(", ID LONG NOT NULL");
                SQL.Append(", InfodruckId LONG NOT NULL");
                SQL.Append(", InfodruckDatum DATETIME NOT NULL");
                SQL.Append(", DruckIndex SHORT NOT NULL");
                SQL.Append(", BelID LONG NULL");
                SQL.Append(", BelPosID LONG NULL");
                SQL.Append(", ZusatzkostenID LONG NULL");
                SQL.Append(", SplitID LONG NULL");
                SQL.Append(", Faktor DOUBLE NULL");
                SQL.Append(", BetragEW CURRENCY NULL");
                SQL.Append(", UmlageBasis CURRENCY NULL");
                SQL.Append(", UmlageBasisME varchar(5) NULL");
                SQL.Append(", Wkz varchar(3) NULL");
                SQL.Append(", Position varchar(50) NULL");
                SQL.Append(", Artikelnummer varchar(50) NULL");
                SQL.Append(", ArtikelBezeichnung1 varchar(50) NULL");
                SQL.Append(", RahmenvertragId LONG NULL");

                // This table has the same five-column key as the cost-item table; Faktor is
                // DOUBLE, while the amounts stay CURRENCY.
                SQL.AppendFormat(", CONSTRAINT PK_{0} PRIMARY KEY(ConnID, ID, InfodruckId, InfodruckDatum, DruckIndex)", "abaTblPrintZusatzkostenSplit");
                SQL.Append(");");

                printAddIn.DbTarget.Execute(SQL.ToString(), RecordsetOptionEnum.dbFailOnError);
                printAddIn.DbTarget.TableDefs.Refresh();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
