/*
 * Prints a client's open sales or purchase documents in batches by exporting their report forms
 * into a directory. ExecutePrintJob opens a session and a client, stores the job settings in
 * static properties and hands over to executePrintJobInternal. That method holds an exclusive
 * "PrintService" semaphore, lists the documents whose status differs from the printed status and
 * calls PrintAbfBeleg for each one up to a batch limit. PrintAbfBeleg picks a print process,
 * rebuilds the document's rows in ELBELORDruckbelegeKennzeichen from it and runs
 * PrintAbfDruckprozess, which advances the row flags and exports each form through
 * PrintAbfDruckbeleg. After each export, AbfDruckkennzeichenSet marks the row and re-enters
 * PrintAbfDruckprozess with istDruck false to advance the flags and set the document status.
 * ExportPath, ExportFormat and Filename are shared static state, so ExecutePrintJob or Initialize
 * must run before any export reads them.
 */
using Renlarex.Core;
using Renlarex.Core.Logging;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Tools;
using Renlarex.Licensing.OfficeLine;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.ReportViewerControl;
using System;
using System.Linq;
using System.Security;

namespace belnetor.OfficeLine.Integration.Print
{
    /// <summary>
    /// Every setting is static and shared by all callers in the process, so the last call to
    /// ExecutePrintJob or Initialize decides the path, format and file name that PrintAbfDruckbeleg
    /// passes to PrintEngine.
    /// </summary>
    public static class PrintHelper
    {
        internal static string UserId { get; set; }
        internal static string Password { get; set; }
        internal static string ExportPath { get; set; }
        /// <summary>
        /// Upper bound on sales documents printed per call. The limit is checked before each print,
        /// so a value of 0 or less prints nothing.
        /// </summary>
        internal static int AnzahlBelegeProBatch { get; set; }
        internal static bool IstAsync { get; set; }
        internal static string ExportFormat { get; set; }
        /// <summary>
        /// Only Initialize assigns this. ExecutePrintJob leaves it at whatever value it already
        /// holds, and PrintAbfDruckbeleg hands that value to PrintEngine.
        /// </summary>
        internal static string Filename { get; set; }
        internal static SecureString securePassword { get; set; }

        /// <summary>
        /// Entry point for one batch run. It validates the export directory, logs in with the given
        /// credentials, opens the client and prints either sales or purchase documents. Any failure
        /// is logged by its message and rethrown unchanged to the caller.
        /// </summary>
        public static void ExecutePrintJob(string datenbankId, short mandantId, String benutzerId, string password, string exportPath, bool istVerkauf, bool istAsync, int anzahlBelegeProBatch, string exportFormat)
        {
            try
            {
                Tools.TraceLog().LogVerbose("PSDEV:=ExecutePrintJob ausgeführt.");
                // Prüfen, ob Ziel-Verzeichnis existiert
                if (!System.IO.Directory.Exists(exportPath))
                {
                    throw new Exception(string.Format("PSDEV:=Der angegebene Pfad [{0}] existiert nicht.", exportPath));
                }

                // The nested using blocks dispose the client first and then the session once the
                // internal job returns or throws.
                using (var session = ApplicationEngine.CreateSession(datenbankId, ApplicationToken.Abf, null, new NamePasswordCredential(benutzerId, password)))
                {
                    using (var mandant = session.CreateMandant(mandantId))
                    {
                        // The settings are stored only after login and client creation succeed,
                        // just before executePrintJobInternal and its callees read them.
                        UserId = benutzerId;
                        Password = password;
                        ExportPath = exportPath;
                        AnzahlBelegeProBatch = anzahlBelegeProBatch;
                        IstAsync = istAsync;
                        ExportFormat = exportFormat;
                        executePrintJobInternal(mandant, istVerkauf);
                    }
                }
                Tools.TraceLog().LogVerbose("PSDEV:=ExecutePrintJob beendet.");
            }
            catch (Exception exp)
            {
                Tools.TraceLog().LogError(exp.Message);
                // A bare throw keeps the original stack trace for the caller.
                throw;
            }
        }

        /// <summary>
        /// Runs one batch for the given client. It lists the candidate documents of one kind and
        /// prints them in list order until the batch limit is reached.
        /// </summary>
        internal static void executePrintJobInternal(Mandant mandant, bool istVerkauf)
        {
            VKBelegeSet belege;
            EKBelegeSet belege2;
            Semaphore semaphore = null;

            // The filter is the client plus a status different from the printed constant.
            // Documents whose status equals PrintConstants.OLAbfBelegstatusGedruckt are left out
            // of every run.
            QueryParameterList queryParameterList = new QueryParameterList()
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Mandant",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = mandant.Id
            });

            queryParameterList.AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Status",
                ComparisonType = ClauseParameterComparisonType.NotEqual,
                Value = PrintConstants.OLAbfBelegstatusGedruckt
            });

            // The lambdas below capture this counter, so it carries over from one item to the next
            // and counts every document handed to PrintAbfBeleg.
            int currentItemsCount = 0;
            try
            {
                // The exclusive lock stops two jobs on the same client from printing at once. If
                // the lock can't be acquired, the method logs and returns without printing
                // anything.
                semaphore = mandant.MultiUserServiceMain.AquireSemaphore("PrintService", "PrintService", SemaphoreLockMode.Exclusive);
                if (semaphore.Failed)
                {
                    Tools.TraceLog().LogError("PSDEV:=Semaphore konnte nicht angefordert werden. Running Job!");
                    return;
                }

                if (istVerkauf)
                {
                    belege = mandant.MainDevice.Entities.VKBelege.GetList(queryParameterList);
                    Tools.TraceLog().LogVerbose(string.Format("PSDEV:=Druck von {0} Verkaufsbelegen.", belege.Count));
                    // Inside ForEach, return only skips the current item. With a limit of 3 and 10
                    // documents, items 1 to 3 are printed and items 4 to 10 still run the lambda
                    // but return at once.
                    belege.ForEach(b =>
                    {
                        if (currentItemsCount >= AnzahlBelegeProBatch) { return; }
                        currentItemsCount++;
                        Tools.TraceLog().LogVerbose(string.Format("PSDEV:=BeldID {0} (CurrentItemCount={1}) wird gedruckt.", b.BelID, currentItemsCount));
                        // PrintAbfBeleg catches and logs its own exceptions, so a locked or parked
                        // document does not stop the batch, yet it still counts toward the limit.
                        PrintAbfBeleg(mandant, b.BelID, istVerkauf);
                        if (currentItemsCount >= AnzahlBelegeProBatch) { Tools.TraceLog().LogVerbose("PSDEV:=" + currentItemsCount + " Belege gedruckt. Aufruf wird verlassen."); }
                    });
                }
                else
                {
                    belege2 = mandant.MainDevice.Entities.EKBelege.GetList(queryParameterList);

                    Tools.TraceLog().LogVerbose(string.Format("PSDEV:=Druck von {0} Einkaufsbelege.", belege2.Count));
                    belege2.ForEach(b =>
                    {
                        // This purchase branch caps the batch at five documents per call, whatever
                        // AnzahlBelegeProBatch holds.
                        if (currentItemsCount >= 5) { return; }
                        currentItemsCount++;
                        Tools.TraceLog().LogVerbose(string.Format("PSDEV:=BeldID {0} (CurrentItemCount={1}) wird gedruckt.", b.BelID, currentItemsCount));
                        PrintAbfBeleg(mandant, b.BelID, istVerkauf);
                        if (currentItemsCount >= 5) { Tools.TraceLog().LogVerbose("PSDEV:=" + currentItemsCount + " Belege gedruckt. Aufruf wird verlassen."); }
                    });
                }


            }
            catch (Exception exp)
            {
                Tools.TraceLog().LogError(exp.Message);
                throw;
            }
            finally
            {
                // The finally block releases the lock on every path, including an exception from
                // printing and the early return after a failed acquisition.
                if (semaphore != null) semaphore.Dispose();
            }
        }

        /// <summary>
        /// Prints one document. It reads the lock and parked state, finds the print process,
        /// rebuilds the print flag rows and exports them. Errors are logged and not rethrown, so
        /// callers cannot tell whether printing succeeded.
        /// </summary>
        public static void PrintAbfBeleg(Mandant mandant, int belegHandle, bool istVerkauf)
        {
            try
            {
                Erfassungsart erfassungsart;
                string belegKz;
                bool istGeparkt;
                int druckProzessId;

                if (istVerkauf)
                {
                    erfassungsart = Erfassungsart.Verkauf;
                    // The sales lookup takes the document handle first and the client second. The
                    // purchase lookup below takes them in the opposite order.
                    var item = mandant.MainDevice.Entities.VKBelege.GetItem(belegHandle, mandant.Id);
                    // A null SaveStatus becomes 0 and counts as not parked. Only the value 1
                    // counts as parked.
                    istGeparkt = item.SaveStatus.GetValueOrDefault() == 1;
                    belegKz = item.Belegkennzeichen;
                }
                else
                {
                    erfassungsart = Erfassungsart.Einkauf;
                    var item = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, belegHandle);
                    istGeparkt = item.SaveStatus.GetValueOrDefault() == 1;
                    belegKz = item.Belegkennzeichen;
                }

                // A true result means the document is locked, and it is then rejected before any
                // print rows are changed.
                if (BelegFunctions.BelegSperre(mandant, erfassungsart, belegHandle))
                {
                    throw new Exception(string.Format("Beleg {0} zum Druck gesperrt.", belegHandle));
                }

                if (istGeparkt)
                {
                    throw new Exception(string.Format("Beleg {0} ist geparkt und kann nicht gedruckt werden.", belegHandle));
                }

                // This returns 0 when no default process is found. InitAbfDruckkennzeichen still
                // prefers a nonzero process already stored on the document.
                druckProzessId = GetAbfPrintStandardDruckprozess(mandant, belegHandle, istVerkauf);

                // The flag rows must exist before PrintAbfDruckprozess runs, because that method
                // reads and exports only what is in ELBELORDruckbelegeKennzeichen.
                InitAbfDruckkennzeichen(mandant, belegHandle, druckProzessId, istVerkauf);
                // Passing true makes PrintAbfDruckprozess export the forms instead of only
                // updating the document status.
                PrintAbfDruckprozess(mandant, belegHandle, true, istVerkauf);


            }
            catch (Exception exp)
            {
                Tools.TraceLog().LogError(exp.Message);

            }
        }

        /// <summary>
        /// Advances the print flags of a document's form rows in Druckindex order. With istDruck
        /// true it then exports every row. With istDruck false it sets the document status to 2.
        /// For purchase documents it also marks the linked PPS rows as printed.
        /// </summary>
        internal static void PrintAbfDruckprozess(Mandant mandant, int belegHandle, bool istDruck, bool istVerkauf)
        {
            int typ;
            VKBelegeItem vkBelegeItem;
            EKBelegeItem ekBelegeItem;

            if (istVerkauf)
            {
                typ = 4000;
            }
            else
            {
                typ = 4100;
            }

            // This query selects pending rows with flags 1 to 5 for the client and kind, sorted by
            // Druckindex. It has no BelID condition, while the UPDATE statements below do filter
            // by BelID.
            QueryParameterList queryParameterList = new QueryParameterList()
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Mandant",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = mandant.Id
            })
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Druckkennzeichen",
                ComparisonType = ClauseParameterComparisonType.Between,
                Value = 1,
                Value2 = 5
            })
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Typ",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = typ
            })
            .AddOrderByParameter(new OrderByParameter()
            {
                FieldName = "Druckindex",
                OrderByType = OrderByParameterType.Ascending
            });

            var druckbelegeKennzeichen = mandant.MainDevice.Entities.DruckbelegeKennzeichen.GetList(queryParameterList);

            if (druckbelegeKennzeichen.Count > 0)
            {
                // A first row marked Warten may only advance when no lower Druckindex row of this
                // document still has a flag below 6. Otherwise the method returns early, without
                // exports, status change or the PPS update.
                if (druckbelegeKennzeichen[0].Warten == true)
                {
                    string sql = string.Format(
                          "BelId={0} AND Druckkennzeichen<6 AND Druckindex<{1} AND Mandant={2} AND Typ={3}"
                          , belegHandle, druckbelegeKennzeichen[0].Druckindex, mandant.Id, typ);

                    bool exists = mandant.MainDevice.Lookup.RowExists("Druckkennzeichen", "ELBELORDruckbelegeKennzeichen", sql);
                    if (!exists)
                    {
                        int value;
                        // The flags 1, 2 and 3 stay as they are and every other value becomes 0. A
                        // row with flag 4 or 5 is written back as 0.
                        switch (druckbelegeKennzeichen[0].Druckkennzeichen)
                        {
                            case 1:
                                value = 1;
                                break;
                            case 2:
                                value = 2;
                                break;
                            case 3:
                                value = 3;
                                break;
                            default:
                                value = 0;
                                break;
                        }
                        string sql2 = "UPDATE ELBELORDruckbelegeKennzeichen SET Druckkennzeichen=" + value + " WHERE BelID=" + belegHandle + " AND Druckbeleg = " + druckbelegeKennzeichen[0].Druckbeleg + " AND Mandant=" + mandant.Id.ToString() + " AND Typ=" + typ;
                        mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql2);

                        // The handled first row is removed here so that the loop below does not
                        // process it a second time.
                        druckbelegeKennzeichen.RemoveAt(0);
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // The remaining rows are processed in Druckindex order until the first one marked
            // Warten. That row and every row after it stay unchanged until a later call.
            foreach (var d in druckbelegeKennzeichen)
            {
                if (d.Warten)
                {
                    break;
                }
                else
                {
                    int value;
                    switch (d.Druckkennzeichen)
                    {
                        case 1:
                            value = 1;
                            break;
                        case 2:
                            value = 2;
                            break;
                        case 3:
                            value = 3;
                            break;
                        default:
                            value = 0;
                            break;
                    }
                    string sql2 = "UPDATE ELBELORDruckbelegeKennzeichen SET Druckkennzeichen=" + value + " WHERE BelID=" + belegHandle + " AND Druckbeleg = " + d.Druckbeleg + " AND Mandant=" + mandant.Id.ToString() + " AND Typ=" + typ;
                    mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql2);
                }
            }


            if (istDruck)
            {
                // This query re-reads every flag row of this document, with no flag range, so each
                // row from the process is handed to PrintAbfDruckbeleg. That method skips the rows
                // whose mode is 6.
                queryParameterList = new QueryParameterList()
                .AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "BelID",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = belegHandle
                })
                .AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "Mandant",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = mandant.Id
                })
                .AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "Typ",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = typ
                })
                .AddOrderByParameter(new OrderByParameter()
                {
                    FieldName = "Druckindex",
                    OrderByType = OrderByParameterType.Ascending
                });

                var druckbelegeKennzeichenSet = mandant.MainDevice.Entities.DruckbelegeKennzeichen.GetList(queryParameterList);
                // Each export ends in AbfDruckkennzeichenSet, which calls this method again with
                // istDruck false. The nested call only updates flags and status and exports
                // nothing, so the recursion is one level deep.
                druckbelegeKennzeichenSet.ForEach(d =>
                {
                    PrintAbfDruckbeleg(mandant, belegHandle, d.Druckbeleg, d.Druckindex, d.DruckkennzeichenValue, d.ExemplareValue, false, istVerkauf);
                });
            }
            else
            {
                if (istVerkauf)
                {
                    vkBelegeItem = mandant.MainDevice.Entities.VKBelege.GetItem(belegHandle, mandant.Id);
                    if (vkBelegeItem != null)
                    {
                        // Status 2 is set here, after a row has been marked.
                        // InitAbfDruckkennzeichen sets status 1 before printing.
                        vkBelegeItem.Status = 2;
                        vkBelegeItem.StatusDatum = DateTime.Today;
                        vkBelegeItem.StatusBearbeiter = mandant.Benutzer.Name;
                        vkBelegeItem.Save();
                    }
                }
                else
                {
                    ekBelegeItem = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, belegHandle);
                    if (ekBelegeItem != null)
                    {
                        ekBelegeItem.Status = 2;
                        ekBelegeItem.StatusDatum = DateTime.Today;
                        ekBelegeItem.StatusBearbeiter = mandant.Benutzer.Name;
                        ekBelegeItem.Save();
                    }
                }
            }

            // The PPS update runs on both the istDruck true and false paths for purchase
            // documents. The joins go from the order through KHKPPSFfBestellmengen to the linked
            // ELBELORPpsFaBelege rows, which get IstGedruckt -1.
            if (typ == 4100)
            {
                string sql = "UPDATE ELBELORPpsFaBelege SET IstGedruckt=-1" +
                  " FROM ELBELOREkBelege EK INNER JOIN KHKPPSFfBestellmengen FFBEST ON EK.BelID=FFBEST.BelIdBestellung AND EK.Mandant=FFBEST.Mandant" +
                  " INNER JOIN ELBELORPpsFaBelege FA ON FFBEST.BelIdFa=FA.BelID AND FFBEST.Mandant=FA.Mandant" +
                  " WHERE EK.BelID=" + belegHandle + " AND EK.Mandant=" + mandant.Id;
                mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql);
            }
        }

        /// <summary>
        /// Replaces the document's flag rows with copies of the form rows of a print process. It
        /// then stores that process on the document and sets its status to 1.
        /// </summary>
        internal static void InitAbfDruckkennzeichen(Mandant mandant, int belegHandle, int druckprozess, bool istVerkauf)
        {
            string sql;
            short typ;
            int itemDruckProzess;
            VKBelegeItem vkbelegeItem = null;
            EKBelegeItem ekbelegeItem = null;
            if (istVerkauf)
            {
                typ = 4000;
                vkbelegeItem = mandant.MainDevice.Entities.VKBelege.GetItem(belegHandle, mandant.Id);
                itemDruckProzess = vkbelegeItem.DruckprozessValue;
            }
            else
            {
                typ = 4100;
                ekbelegeItem = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, belegHandle);
                itemDruckProzess = ekbelegeItem.DruckprozessValue;
            }

            // A process already stored on the document wins over the passed default. With a
            // default of 7 and a stored 12, process 12 is used; with a stored 0, process 7 is
            // used.
            if (itemDruckProzess != 0)
            {
                druckprozess = itemDruckProzess;
            }
            // Deleting first makes a rerun replace the rows instead of adding duplicates for the
            // same document and kind.
            sql = "DELETE FROM ELBELORDruckbelegeKennzeichen "
                + " WHERE BelID=" + belegHandle
                + "   AND Mandant=" + mandant.Id.ToString()
                + "   AND Typ=" + typ;
            mandant.MainDevice.GenericConnection.ExecuteNonQuery(sql);
            // Each template row's Druckmodus becomes the starting Druckkennzeichen. Today's date
            // and the user name, quoted through SqlStrings.ToSqlString, are stamped on every
            // copied row.
            sql = "INSERT INTO ELBELORDruckbelegeKennzeichen (BelID, Druckbeleg, Mandant, Typ, Druckindex, Warten, Exemplare, Druckkennzeichen, Datum, Mitarbeiter)" +
                                               " SELECT " + belegHandle + " AS BelID" +
                                               ", Druckbeleg, " + mandant.Id.ToString() + " AS Mandant, " + typ + " AS Typ" +
                                               ", Druckindex, Warten, Exemplare, Druckmodus AS Druckkennzeichen" +
                                               "," + DateTimeHelper.DateToAdo(DateTime.Today) + " AS Datum" +
                                               ", " + SqlStrings.ToSqlString(mandant.Benutzer.Name) + " AS Mitarbeiter" +
                                               " FROM ELBELORDruckprozesseDruckbelege" +
                                               "  WHERE Druckprozess=" + druckprozess +
                                               " AND Typ=" + typ;

            GenericCommandExecuteResult result = mandant.MainDevice.GenericConnection.TryExecuteNonQuery(sql);
            // Zero inserted rows count as a failure, as with process 0 or a process without forms.
            // The delete has already run by then, so the document is left with no rows and its
            // status is unchanged.
            if (!result.State.IsSucceeded || result.State.ItemsAffected == 0)
            {
                Tools.TraceLog().LogVerbose(string.Format("PSDEV:=Beleg [{0}] konnte nicht in die DruckbelegeKennzeichen hinzugefügt werden.", belegHandle));
                throw new Exception(string.Format("Beleg [{0}] konnte nicht in die DruckbelegeKennzeichen hinzugefühgt werden.", belegHandle));
            }

            // Status and process are saved only after the insert has produced rows.
            if (istVerkauf)
            {
                vkbelegeItem.Status = 1;
                vkbelegeItem.Druckprozess = druckprozess;
                vkbelegeItem.Save();
            }
            else
            {
                ekbelegeItem.Status = 1;
                ekbelegeItem.Druckprozess = druckprozess;
                ekbelegeItem.Save();
            }
        }

        /// <summary>
        /// Exports one form of a document and then marks its row as printed. A mode of 6 does
        /// nothing. Missing form definitions and incomplete report data only write a log entry.
        /// </summary>
        internal static void PrintAbfDruckbeleg(Mandant mandant, int belegHandle, short druckbeleg, short druckindex, short druckmodus, short exemplare, bool istStapeldruck, bool istVerkauf)
        {
            Int16 typ;
            DruckbelegeItem druckbelegeItem = null;
            DruckbelegeDItem druckbelegeItemD = null;
            DruckbelegeAItem druckbelegeItemA = null;
            string report = string.Empty;
            string reportB = string.Empty;
            string reportPath = string.Empty;
            string parentId = string.Empty;
            int saveStatus = 0;
            string belegkennzeichen = string.Empty;
            string sprache = string.Empty;
            string belegart = string.Empty;
            string beleg = string.Empty;
            string title = string.Empty;
            string fileName = string.Empty;
            Tools.TraceLog().LogVerbose("PSDEV:=Anfang PrintAbfDruckbeleg");
            if (druckmodus == 6)
            {

            }
            else
            {
                if (istVerkauf)
                {
                    typ = 4000 ;
                }
                else
                {
                    typ = 4100 ;
                }

                // The general definition is always loaded. Client country 1 also loads the D
                // variant and country 4 loads the A variant.
                druckbelegeItem = mandant.MainDevice.Entities.Druckbelege.GetItem(druckbeleg, typ);
                if (mandant.CountryId == 1)
                {
                    druckbelegeItemD = mandant.MainDevice.Entities.DruckbelegeD.GetItem(druckbeleg, typ);
                }
                if (mandant.CountryId == 4)
                {
                    druckbelegeItemA = mandant.MainDevice.Entities.DruckbelegeA.GetItem(druckbeleg, typ);
                }

                if (druckbelegeItem == null && druckbelegeItemD == null && druckbelegeItemA == null)
                {
                    Tools.TraceLog().LogVerbose("PSDEV:=Druckbeleg nicht gefunden.");
                }
                else
                {
                    if (mandant.CountryId == 4)
                    {
                        if (druckbelegeItemA != null)
                        {
                            report = druckbelegeItemA.Report;
                            parentId = druckbelegeItemA.PartnerId;
                            reportPath = druckbelegeItemA.LoesungId;
                        }
                    }
                    else if (mandant.CountryId == 1)
                    {
                        if (druckbelegeItemD != null)
                        {
                            report = druckbelegeItemD.Report;
                            parentId = druckbelegeItemD.PartnerId;
                            reportPath = druckbelegeItemD.LoesungId;
                        }
                    }
                    // When a general definition exists, it overwrites the country values set just
                    // above, so the country variants only apply when the general definition is
                    // missing.
                    if (druckbelegeItem != null)
                    {
                        report = druckbelegeItem.Report;
                        parentId = druckbelegeItem.PartnerId;
                        reportPath = druckbelegeItem.LoesungId;
                    }

                    // Both PartnerId and LoesungId are needed to build the report class name.
                    // Without them, no export happens and the row flag stays unchanged.
                    if (string.IsNullOrWhiteSpace(parentId) || string.IsNullOrWhiteSpace(reportPath))
                    {
                        Tools.TraceLog().LogVerbose("PSDEV:=Druckbeleg ist kein .NET-Reporting-Typ.");
                    }
                    else
                    {
                        
                        if (istVerkauf)
                        {
                            var vkbelegeItem = mandant.MainDevice.Entities.VKBelege.GetItem(belegHandle, mandant.Id);
                            saveStatus = vkbelegeItem.SaveStatus.ToInt32();
                            belegkennzeichen = vkbelegeItem.Belegkennzeichen;
                            sprache = vkbelegeItem.Sprache;
                            belegart = vkbelegeItem.Belegart;
                            // The document number shown in the title is the year, the client's
                            // separator and the number joined together, for example year 24,
                            // separator "-" and number 1005 give "24-1005".
                            beleg = string.Format("{0}{1}{2}", vkbelegeItem.BelegjahrValue, mandant.WawiMethods.TrennzeichenBelegnummer, vkbelegeItem.BelegnummerValue);
                        }
                        else
                        {
                            var ekbelegeItem = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, belegHandle);
                            saveStatus = ekbelegeItem.SaveStatus.ToInt32();
                            belegkennzeichen = ekbelegeItem.Belegkennzeichen;
                            sprache = ekbelegeItem.Sprache;
                            belegart = ekbelegeItem.Belegart;
                            beleg = string.Format("{0}{1}{2}", ekbelegeItem.BelegjahrValue, mandant.WawiMethods.TrennzeichenBelegnummer, ekbelegeItem.BelegnummerValue);
                        }
              
                        // Documents in language "D" use the document type as stored. Other
                        // languages pass it through the client's translation service.
                        if (sprache == "D")
                        {
                            title = string.Format("{0} - {1} {2}", belegart, reportB, beleg);
                        }
                        else
                        {
                            title = string.Format("{0} - {1} {2}", mandant.TranslationService.GetTranslation(sprache, belegart), mandant.TranslationService.GetTranslation(sprache, reportB), beleg);
                        }

                        // A save status below 1 ends the method before export and before the row
                        // is marked printed.
                        if (saveStatus < 1)
                        {
                            return;
                        }
                        if (report == "Colli")
                        {
                            fileName = report + "COL";
                        }
                        else if (report.Contains("Ueberweisung"))
                        {
                            fileName = report;
                        }
                        else
                        {
                            fileName = report + "_" + belegkennzeichen;
                        }
                        var reportClass=string.Empty;
                        if(istVerkauf)
                        {
                             // For example, report "Rechnung", partner "P1" and path "L1" give
                             // "rptVkRechnung.P1.L1"; purchase documents use the prefix "rptEk".
                             reportClass= "rptVk" + report + "." + parentId + "." + reportPath;
                        }
                        else
                        {
                            reportClass="rptEk" + report + "." + parentId + "." + reportPath;
                        }

                        
                        var projectBelegartBool = false;
                        if (istVerkauf)
                        {
                            // The project flag is looked up only for sales documents when the
                            // licence option is available. It is true when the document type is a
                            // collective document type with Projekt 3.
                            if (Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.Manufacturing2))
                            {
                                projectBelegartBool = mandant.MainDevice.Lookup.RowCount("KHKVKBelegarten", "Kennzeichen=" + SqlStrings.ToSqlString(belegkennzeichen) + " AND IstSammelbeleg=-1 AND Projekt=3") > 0;
                            }
                        }
                        
                        // PrintEngine receives the static ExportPath, ExportFormat and Filename,
                        // so one of the setup methods must have run before this point.
                        PrintEngine printVersand = new PrintEngine(mandant, ExportPath, ExportFormat, Filename);
                        printVersand.Export(
                            reportClass, belegHandle, sprache, belegart, typ, report, false, false, false, 0, projectBelegartBool, string.Empty, title, false);

                        // Marking the row printed also triggers the flag and status update in
                        // PrintAbfDruckprozess.
                        AbfDruckkennzeichenSet(mandant, belegHandle, druckbeleg, druckindex, PrintConstants.OLAbfDruckkzGedruckt, istVerkauf);


                    }
                }
            }
        }

        /// <summary>
        /// Finds the default print process for a document in two steps. It first matches its
        /// document code and exact form variant, then the same code with the variant "*". Standard
        /// below 0 marks a default entry. The result is 0 when the document or both entries are
        /// missing.
        /// </summary>
        internal static int GetAbfPrintStandardDruckprozess(Mandant mandant, int belegHandle, Boolean istVerkauf)
        {
            QueryParameterList queryParameterList;
            VKBelegeItem vkbelegeItem = null;
            EKBelegeItem ekbelegeItem = null;
            string formularvariante, belegkennzeichen;
            short typ;
            var druckprozess = 0;
            if (istVerkauf)
            {
                vkbelegeItem = mandant.MainDevice.Entities.VKBelege.GetItem(belegHandle, mandant.Id);
                if (vkbelegeItem == null)
                {
                    return 0;
                }
                formularvariante = vkbelegeItem.Formularvariante;
                belegkennzeichen = vkbelegeItem.Belegkennzeichen;
                typ = 4000;
            }
            else
            {
                ekbelegeItem = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, belegHandle);
                if (ekbelegeItem == null)
                {
                    return 0;
                }
                formularvariante = ekbelegeItem.Formularvariante;
                belegkennzeichen = ekbelegeItem.Belegkennzeichen;
                typ = 4100;
            }

            queryParameterList = new QueryParameterList()
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Belegkennzeichen",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = belegkennzeichen
            })
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Formularvariante",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = formularvariante
            })
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Standard",
                ComparisonType = ClauseParameterComparisonType.LessThan,
                Value = 0
            })
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Typ",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = typ
            });

            var druckbelegeBelegarten = mandant.MainDevice.Entities.DruckprozesseBelegarten.GetItem(queryParameterList);

            // An exact variant match wins. The "*" lookup runs only when no entry exists for the
            // document's own variant.
            if (druckbelegeBelegarten != null)
            {
                druckprozess = druckbelegeBelegarten.Druckprozess;
            }
            else
            {
                queryParameterList = new QueryParameterList()
                .AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "Belegkennzeichen",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = belegkennzeichen
                })
                .AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "Formularvariante",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = "*"
                })
                .AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "Standard",
                    ComparisonType = ClauseParameterComparisonType.LessThan,
                    Value = 0
                })
                .AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "Typ",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = typ
                });

                var druckbelegeBelegarten1 = mandant.MainDevice.Entities.DruckprozesseBelegarten.GetItem(queryParameterList);
                if (druckbelegeBelegarten1 != null)
                {
                    druckprozess = druckbelegeBelegarten1.Druckprozess;
                }
            }
            return druckprozess;
        }

        /// <summary>
        /// Sets the flag of one form row, identified by client, document, index, form and kind, and
        /// then updates the flags and status through PrintAbfDruckprozess. If no row matches,
        /// nothing is changed and the status stays as it was.
        /// </summary>
        internal static void AbfDruckkennzeichenSet(Mandant mandant, int belegHandle, short druckbeleg, short druckindex, short kennzeichen, bool istVerkauf)
        {
            QueryParameterList queryParameterList = new QueryParameterList()
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Mandant",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = mandant.Id
            })
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "BelID",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = belegHandle
            })
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Druckindex",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = druckindex
            })
            .AddClauseParameter(new ClauseParameter()
            {
                FieldName = "Druckbeleg",
                ComparisonType = ClauseParameterComparisonType.Equal,
                Value = druckbeleg
            });

            if (istVerkauf)
            {
                queryParameterList.AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "Typ",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = 4000
                });
            }
            else
            {
                queryParameterList.AddClauseParameter(new ClauseParameter()
                {
                    FieldName = "Typ",
                    ComparisonType = ClauseParameterComparisonType.Equal,
                    Value = 4100
                });
            }


            var druckbelegeKennzeichenItem = mandant.MainDevice.Entities.DruckbelegeKennzeichen.GetItem(queryParameterList);
            if (druckbelegeKennzeichenItem != null)
            {
                // A row flag of -3 is moved down by three to -6 instead of taking the passed
                // value. Any other flag is replaced with kennzeichen.
                if ((int?)druckbelegeKennzeichenItem.Druckkennzeichen == -3)
                {
                    druckbelegeKennzeichenItem.Druckkennzeichen = (short?)(druckbelegeKennzeichenItem.Druckkennzeichen - 3).ToInt16();
                }
                else
                {
                    druckbelegeKennzeichenItem.Druckkennzeichen = kennzeichen;
                }
                druckbelegeKennzeichenItem.Datum = DateTime.Today;
                druckbelegeKennzeichenItem.Mitarbeiter = mandant.Benutzer.Name;
                druckbelegeKennzeichenItem.Save();

                // Passing istDruck false means this call only advances the following rows and sets
                // the document status, so it never exports again.
                PrintAbfDruckprozess(mandant, belegHandle, false, istVerkauf);

            }
        }

        /// <summary>
        /// Prepares the static settings for callers that already have an open client. The user name
        /// and secure password come from the client's credential. AnzahlBelegeProBatch and IstAsync
        /// are left untouched.
        /// </summary>
        public static void Initialize(Mandant mandant, string exportPath, string exportFormat, string filename)
        {
            var credential = mandant.Credential;
            UserId = credential.Name;
            securePassword = credential.Password;
            ExportPath = exportPath;
            ExportFormat = exportFormat;
            Filename = filename;
        }
    }
}
