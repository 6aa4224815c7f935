/*
 * Runs one batch of pending documents in one of three modes (print, export to file, or e-mail) and
 * writes each document's outcome back through ErwDruckBelegeData.Update. Execute calls a Prepare
 * method, which loads the pending records, takes a semaphore per record, resolves the cached
 * configuration and print process, and collects the records in a mode-specific list. It then calls
 * the matching Execute method, which processes each prepared record, stores -1 or 2 in its status
 * field, and disposes its semaphore. Print, export and e-mail each archive the rendered document
 * through a DMS helper after output; print does so only for originals. Records that failed in
 * preparation carry a FehlerText and are only written back during execution, never processed.
 */
using belnetor.Sage100.Wawi.ErwDruck.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.BasicData;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using System.Net;
using System.IO;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Telrirel.Print.DMS;
using belnetor.Sage100.Integration.Entities;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Print;
using Renlarex.Core.Base;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.Wawi.ErwDruck
{
    /// <summary>
    /// Holds per-run state, so one instance serves one Execute call: the lists and the
    /// configuration cache are filled during preparation and never cleared.
    /// </summary>
    public class ErwDruckBelegeManager
    {
        /// <summary>
        /// Client context passed to every data access, print engine and helper call.
        /// </summary>
        private readonly Mandant _man;
        private ApplicationStateInfo _errors;
        /// <summary>
        /// Never returns null; it creates the instance on demand even though the constructor
        /// already sets one.
        /// </summary>
        public ApplicationStateInfo Errors { get { return _errors ?? (_errors = new ApplicationStateInfo()); } }
        /// <summary>
        /// Cache of configurations keyed by GrundlagenId, filled by GetDruckDataConfig so that
        /// records sharing a basis read their configuration only once per run.
        /// </summary>
        private readonly Dictionary<int, ErwDruckDataConfig> _druckDataConfigs = new Dictionary<int, ErwDruckDataConfig>();
        /// <summary>
        /// Each of the three lists is filled only by its own Prepare method and then read by the
        /// matching Execute method.
        /// </summary>
        private readonly List<ErwDruckBelege> _belegePrint = new List<ErwDruckBelege>();
        private readonly List<ErwDruckBelege> _belegeExport = new List<ErwDruckBelege>();
        private readonly List<ErwDruckBelege> _belegeEmail = new List<ErwDruckBelege>();
        private readonly List<Beleg> _beleg = new List<Beleg>();
        /// <summary>
        /// A single engine instance shared by all print and export calls of this run.
        /// </summary>
        private readonly belnetor.Sage100.Integration.Print.PrintEngine _printEngine;
        private readonly ExecuteMode _executeMode;
        private readonly bool _useCommunicationPackage;
        
        public ErwDruckBelegeManager(Mandant man, ExecuteMode executeMode)
        {
            _man = man;
            _executeMode = executeMode;
            _printEngine = new belnetor.Sage100.Integration.Print.PrintEngine();

            // Read once per run and passed to every e-mail item built by
            // ErwDruckEmailHelper.GetEmailVersandItem.
            _useCommunicationPackage = _man.License.OptionAvailable(LicenseComponent.Communication);
            _errors = new ApplicationStateInfo();
        }

        /// <summary>
        /// Only the prepare/execute pair that matches the constructor's mode runs, because the
        /// three mode checks exclude each other. Each catch rethrows unchanged, so exceptions not
        /// handled per record reach the caller.
        /// </summary>
        public void Execute()
        {
            if (_executeMode == ExecuteMode.Print)
            {
                try 
                {
                    PreparePrint();
                    ExecutePrint();
                }
                catch (Exception)
                {
                    throw;
                }
            }
            if (_executeMode == ExecuteMode.Export)
            {
                try 
                {
                    PrepareExport();
                    ExecuteExport();
                }
                catch (Exception)
                {
                    throw;
                }
            }
            if (_executeMode == ExecuteMode.Email)
            {
                try 
                {
                    PrepareEmail();
                    ExecuteEmail();
                }
                catch (Exception)
                {
                    throw;
                }
            }
        }

        private void PreparePrint()
        {
            // The guard keeps preparation a no-op if it is ever called under a different mode,
            // which leaves the print list empty.
            if (_executeMode != ExecuteMode.Print) return;
            var belege = ErwDruckBelegeData.GetDruckBelege(_man);
            // Records are handled in order of their Erfassungsart, and that same order is kept in
            // the list that ExecutePrint walks.
            foreach (var druckbeleg in belege.OrderBy(b => b.Erfassungsart))
           {
                // The helper sets druckbeleg.Semaphore. When it stays null, the record is skipped
                // completely: it is neither added to the list nor written back, so its stored
                // status stays as it was.
                ErwDruckHelper.CreateSemaphore(_man, druckbeleg);
                if (druckbeleg.Semaphore == null) continue;
                try
                {
                    // Clearing the text matters because ExecutePrint treats any non-blank
                    // FehlerText as a preparation failure and skips the record.
                    druckbeleg.FehlerText = "";
                    // A missing GrundlagenId is mapped to key 0, and GetDruckDataConfig throws
                    // when no configuration exists for it.
                    druckbeleg.ErwDruckDataConfig = GetDruckDataConfig((int)(druckbeleg.GrundlagenId ?? 0));
                    // A printer is required either on the configuration itself or on at least one
                    // document configuration in print mode. For example, a blank config printer
                    // with only e-mail document entries fails here.
                    if (String.IsNullOrWhiteSpace(druckbeleg.ErwDruckDataConfig.Drucker)
                        && !druckbeleg.ErwDruckDataConfig.DocumentConfig.Any(p => p.Modus == DokumentModus.Druck 
                            && !String.IsNullOrWhiteSpace(p.Drucker))) throw new OfficeLineException(25020, string.Format("Kein Drucker für Grundlage {0} hinterlegt", druckbeleg.GrundlagenId));
                    // Builds the report parameters for this record. PrintBeleg later adds and
                    // removes the copy flag on this same list, and the export and e-mail engines
                    // receive it unchanged.
                    druckbeleg.NamedParameters = belnetor.Sage100.Integration.Telrirel.PrintEngine.InitParameters(_man, druckbeleg.BelID, druckbeleg.Erfassungsart);
                    druckbeleg.NamedParameters.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter { Name = "belnetorIgnoreErwDruck", DataType = DataTypeSimple.String, Value = "-1" });
                    // GetDruckprozess throws when no process or no matching print item exists,
                    // which marks the record as failed here.
                    druckbeleg.DruckProzess = GetDruckprozess(druckbeleg);
                    //Dokumente vorbereiten
                    ErwDruckDocumentHelper.PrepareDocuments(_man, druckbeleg, DokumentModus.Druck);
                }
                catch (Exception ex)
                {
                    // Status 2 is the failure value used throughout. The record is still added
                    // below, so ExecutePrint writes this status and the message back and releases
                    // the semaphore.
                    druckbeleg.IstGedruckt = 2;
                    druckbeleg.FehlerText = ex.Message;
                }
                _belegePrint.Add(druckbeleg);
            }
        }

        private void PrepareExport()
        {
            if (_executeMode != ExecuteMode.Export) return;
            // Follows the same semaphore, configuration and failure pattern as PreparePrint, but
            // checks the export settings instead of the printer.
            var belege = ErwDruckBelegeData.GetExportBelege(_man);
            foreach (var druckbeleg in belege.OrderBy(b => b.Erfassungsart))
           {
                ErwDruckHelper.CreateSemaphore(_man, druckbeleg);
                if (druckbeleg.Semaphore == null) continue;
                try
                {
                    druckbeleg.FehlerText = "";
                    druckbeleg.ErwDruckDataConfig = GetDruckDataConfig((int)(druckbeleg.GrundlagenId ?? 0));
                    // Path, file format and file name must all be non-blank. The first one missing
                    // stops preparation with its own message.
                    if (String.IsNullOrWhiteSpace(druckbeleg.ErwDruckDataConfig.ExportPfad))
                        throw new OfficeLineException(25020, string.Format("Exportpfad für Grundlage {0} nicht angegeben", druckbeleg.GrundlagenId));
                    if (String.IsNullOrWhiteSpace(druckbeleg.ErwDruckDataConfig.ExportDateiformat))
                        throw new OfficeLineException(25020, string.Format("Dateiformat für Grundlage {0} nicht angegeben", druckbeleg.GrundlagenId));
                    if (String.IsNullOrWhiteSpace(druckbeleg.ErwDruckDataConfig.ExportDateiname))
                        throw new OfficeLineException(25020, string.Format("Dateiname für Grundlage {0} nicht angegeben", druckbeleg.GrundlagenId));
                    druckbeleg.NamedParameters = belnetor.Sage100.Integration.Telrirel.PrintEngine.InitParameters(_man, druckbeleg.BelID, druckbeleg.Erfassungsart);
                    druckbeleg.NamedParameters.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter { Name = "belnetorIgnoreErwDruck", DataType = DataTypeSimple.String, Value = "-1" });
                    druckbeleg.DruckProzess = GetDruckprozess(druckbeleg);
                    // The file name is built from the configured pattern by replacing placeholders
                    // for this record. Characters not allowed in file names are then stripped, so
                    // the result can be used directly as the target file name.
                    druckbeleg.DateinameFormatted = ErwDruckHelper.ReplacePlatzhalterBeleg(_man, druckbeleg, _executeMode);
                    druckbeleg.DateinameFormatted = FileNameApi.FileNameRemoveChars(druckbeleg.DateinameFormatted);
                }
                catch (Exception ex)
                {
                    druckbeleg.IstExportiert = 2;
                    druckbeleg.FehlerText = ex.Message;
                }
                _belegeExport.Add(druckbeleg);
            }
        }

        private void PrepareEmail()
        {
            if (_executeMode != ExecuteMode.Email) return;
            // Follows the same pattern for e-mail. A configured SMTP server is the sign that the
            // basis is set up for sending mail.
            var belege = ErwDruckBelegeData.GetEmailBelege(_man);
            foreach (var druckbeleg in belege.OrderBy(b => b.Erfassungsart))
            {
                ErwDruckHelper.CreateSemaphore(_man, druckbeleg);
                if (druckbeleg.Semaphore == null) continue;
                try
                {
                    druckbeleg.FehlerText = "";
                    druckbeleg.ErwDruckDataConfig = GetDruckDataConfig((int)(druckbeleg.GrundlagenId ?? 0));
                    // Only null or empty counts as missing here, while the checks after it also
                    // reject whitespace-only values.
                    if (String.IsNullOrEmpty(druckbeleg.ErwDruckDataConfig.EmailSmtpServer))
                        throw new OfficeLineException(25020, string.Format("Grundlage {0} nicht für E-Mail-Versand konfiguriert!", druckbeleg.GrundlagenId));
                    if (String.IsNullOrWhiteSpace(druckbeleg.ErwDruckDataConfig.EmailDateiformat))
                        throw new OfficeLineException(25020, string.Format("Dateiformat für Grundlage {0} nicht angegeben", druckbeleg.GrundlagenId));
                    if (String.IsNullOrWhiteSpace(druckbeleg.ErwDruckDataConfig.EmailDateiname))
                        throw new OfficeLineException(25020, string.Format("Dateiname für Grundlage {0} nicht angegeben", druckbeleg.GrundlagenId));
                    druckbeleg.NamedParameters = belnetor.Sage100.Integration.Telrirel.PrintEngine.InitParameters(_man, druckbeleg.BelID, druckbeleg.Erfassungsart);
                    druckbeleg.NamedParameters.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter { Name = "belnetorIgnoreErwDruck", DataType = DataTypeSimple.String, Value = "-1" });
                    druckbeleg.DruckProzess = GetDruckprozess(druckbeleg);
                    druckbeleg.DateinameFormatted = ErwDruckHelper.ReplacePlatzhalterBeleg(_man, druckbeleg, _executeMode);
                    druckbeleg.DateinameFormatted = FileNameApi.FileNameRemoveChars(druckbeleg.DateinameFormatted);
                    //Dokumente vorbereiten
                    ErwDruckDocumentHelper.PrepareDocuments(_man, druckbeleg, DokumentModus.Email);
                }
                catch (Exception ex)
                {
                    druckbeleg.IstEmailVersendet = 2;
                    druckbeleg.FehlerText = ex.Message;
                }
                _belegeEmail.Add(druckbeleg);
            }
        }

        private void ExecutePrint()
        {
            // A continue inside the try still runs the finally block, so records skipped for a
            // preparation error are still written back with status 2 and their semaphore is
            // released.
            foreach (var druckbeleg in _belegePrint)
            {
                try
                {
                    if (druckbeleg.Semaphore == null) continue;
                    if (!String.IsNullOrWhiteSpace(druckbeleg.FehlerText)) continue;
                    //Drucken der Original-Exemplare muss als erstes erfolgen
                    if (druckbeleg.ErwDruckDataConfig.AnzahlOriginale > 0)
                    {
                        DmsHelperTelrirelBeleg dmsHelper = new DmsHelperTelrirelBeleg(_man, druckbeleg.BelID, druckbeleg.Erfassungsart);
                        dmsHelper.PrepareDruckProcessForPdfExport(druckbeleg.DruckProzess);
                        PrintBeleg(druckbeleg, druckbeleg.ErwDruckDataConfig.AnzahlOriginale, false);
                        dmsHelper.BelegToArchiv(druckbeleg.DruckProzess);
                    }
                    // Copies are printed without archiving, with the copy text parameter switched
                    // on by PrintBeleg.
                    if (druckbeleg.ErwDruckDataConfig.AnzahlKopien > 0)
                        PrintBeleg(druckbeleg, druckbeleg.ErwDruckDataConfig.AnzahlKopien, true);
                    // Document print errors do not throw. They are appended to FehlerText, which
                    // still turns the final status into 2.
                    PrintBelegDocuments(druckbeleg);
                }
                catch (Exception ex)
                {
                    druckbeleg.IstGedruckt = 2;
                    druckbeleg.FehlerText = ex.Message;
                }
                finally
                {
                    // The final status comes only from FehlerText: empty means -1, anything else
                    // means 2. This overrides the value set in the catch block.
                    druckbeleg.IstGedruckt = (Int16)(String.IsNullOrEmpty(druckbeleg.FehlerText) ? -1 : 2);
                    // The print timestamp is set only when the status converts to true, so it is
                    // set after a successful run.
                    if (druckbeleg.IstGedruckt.ToBoolean()) druckbeleg.GedrucktAm = DateTime.Now;
                    ErwDruckBelegeData.Update(_man, druckbeleg);
                    // Releasing the semaphore here, after the write-back, keeps the record locked
                    // until its status is stored.
                    if (druckbeleg.Semaphore != null) druckbeleg.Semaphore.Dispose();
                }
            }
        }

        private void ExecuteExport()
        {
            foreach (var druckbeleg in _belegeExport)
            {
                try
                {
                    if (druckbeleg.Semaphore == null) continue;
                    if (!String.IsNullOrWhiteSpace(druckbeleg.FehlerText)) continue;
                    // Creates the target folder on first use, so a configured path does not have
                    // to exist beforehand.
                    if (!Directory.Exists(druckbeleg.ErwDruckDataConfig.ExportPfad)) Directory.CreateDirectory(druckbeleg.ErwDruckDataConfig.ExportPfad);
                    DmsHelperTelrirelBeleg dmsHelper = new DmsHelperTelrirelBeleg(_man, druckbeleg.BelID, druckbeleg.Erfassungsart);
                    dmsHelper.PrepareDruckProcessForPdfExport(druckbeleg.DruckProzess);
                    // Exports the whole process into the configured folder, using the cleaned file
                    // name from preparation and the configured format.
                    _printEngine.ExportProzess(_man, druckbeleg.DruckProzess, druckbeleg.Benutzer, druckbeleg.ErwDruckDataConfig.ExportPfad, druckbeleg.DateinameFormatted, druckbeleg.ErwDruckDataConfig.ExportDateiformat, druckbeleg.NamedParameters);
                    dmsHelper.BelegToArchiv(druckbeleg.DruckProzess);
                }
                catch (Exception ex)
                {
                    druckbeleg.IstExportiert = 2;
                    druckbeleg.FehlerText = ex.Message;
                }
                finally
                {
                    druckbeleg.IstExportiert = (Int16)(String.IsNullOrEmpty(druckbeleg.FehlerText) ? -1 : 2);
                    if (druckbeleg.IstExportiert.ToBoolean()) druckbeleg.ExportiertAm = DateTime.Now;
                    ErwDruckBelegeData.Update(_man, druckbeleg);
                    if (druckbeleg.Semaphore != null) druckbeleg.Semaphore.Dispose();
                }
            }
        }

        private void ExecuteEmail()
        {
            // Follows the same write-back and semaphore release in finally as ExecutePrint. In the
            // catch, however, the message is appended to any text SendBeleg already set.
            foreach (var druckbeleg in _belegeEmail)
            {
                try
                {
                    if (druckbeleg.Semaphore == null) continue;
                    if (!String.IsNullOrWhiteSpace(druckbeleg.FehlerText)) continue;
                    DmsHelperTelrirelBeleg dmsHelper = new DmsHelperTelrirelBeleg(_man, druckbeleg.BelID, druckbeleg.Erfassungsart);
                    dmsHelper.PrepareDruckProcessForPdfExport(druckbeleg.DruckProzess);
                    // SendBeleg does not throw for mail failures. It records them in FehlerText,
                    // which the finally block turns into status 2.
                    SendBeleg(druckbeleg);
                    dmsHelper.BelegToArchiv(druckbeleg.DruckProzess);
                }
                catch (Exception ex)
                {
                    druckbeleg.IstEmailVersendet = 2;
                    druckbeleg.FehlerText += ex.Message;
                }
                finally
                {
                    druckbeleg.IstEmailVersendet = (Int16)(String.IsNullOrEmpty(druckbeleg.FehlerText) ? -1 : 2);
                    if (druckbeleg.IstEmailVersendet.ToBoolean()) druckbeleg.EmailVersendetAm = DateTime.Now;
                    ErwDruckBelegeData.Update(_man, druckbeleg);
                    if (druckbeleg.Semaphore != null) druckbeleg.Semaphore.Dispose();
                }
            }
        }

        /// <summary>
        /// Renders the process anzahl times and forces each print item to one copy per run, so
        /// anzahl alone sets the page count. For example, 3 copies means three engine calls of one
        /// copy each.
        /// </summary>
        private void PrintBeleg(ErwDruckBelege druckbeleg, short anzahl, bool isCopy)
        {
            const string copyTextKey = "rpKopieText";
            druckbeleg.DruckProzess.Drueckbelege.ForEach(d => d.Exemplare = 1);
            if (isCopy)
            {
                // Setting the copy flag before the loop makes every copy in this call carry it.
                druckbeleg.NamedParameters.SetParameter(copyTextKey, "-1");
            }
            for (short i = 1; i <= anzahl; i++) _printEngine.PrintProzess(_man, druckbeleg.DruckProzess, druckbeleg.Benutzer, druckbeleg.NamedParameters, false, druckbeleg.ErwDruckDataConfig.Drucker);
            // Originals leave the parameters unchanged. For copies the flag is removed afterwards,
            // so later prints of this record do not carry it.
            if (!isCopy) return;
            if (druckbeleg.NamedParameters.Any(p => p.Name == copyTextKey)) druckbeleg.NamedParameters.Remove(copyTextKey);
        }

        private static void PrintBelegDocuments(ErwDruckBelege druckbeleg)
        {
            // Only documents in print mode are sent to a printer, and e-mail documents are ignored
            // here.
            if (druckbeleg.Dokumente == null) return;
            if (!druckbeleg.Dokumente.Any(p => p.Modus == DokumentModus.Druck)) return;
            foreach (var dokument in druckbeleg.Dokumente.Where(p => p.Modus == DokumentModus.Druck))
            {
                try
                {
                    // A document-level printer wins; otherwise the configuration's printer is
                    // used. PreparePrint ensures that at least one of these is configured.
                    string drucker = String.IsNullOrWhiteSpace(dokument.Drucker) ? druckbeleg.ErwDruckDataConfig.Drucker : dokument.Drucker;
                    ErwDruckDocumentPrintHelper.Print(dokument.Zieldatei, drucker);
                    // Waits one second after each document before the next one is sent.
                    System.Threading.Thread.Sleep(1000);
                }
                catch (Exception ex)
                {
                    TraceLog.LogException(ex);
                    // Errors are appended rather than thrown, so one failing document does not
                    // stop the others and still marks the record as failed.
                    druckbeleg.FehlerText += ex.Message;
                }
            }
        }

        /// <summary>
        /// One error collection is shared by item building and all item sends. Its summary ends up
        /// in FehlerText whenever it holds anything.
        /// </summary>
        private void SendBeleg(ErwDruckBelege druckbeleg)
        {
            var errors = new ApplicationStateInfo();
            try
            {
                var items = GetMailItems(druckbeleg, errors);
                // Because the collection is shared, once an item records an error, every later
                // item sees errors and is not sent. It is still stored as failed with the
                // accumulated messages.
                items.ForEach(mailItem => SendMailItem(druckbeleg, mailItem, errors));
                if (errors.Any()) druckbeleg.FehlerText = errors.GetDescriptionSummary();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // An exception from building or sending the items, including one rethrown by
                // SendMailItem, is logged and turned into an error entry instead of being passed
                // to ExecuteEmail.
                errors.Add(new ApplicationStateInfoItem(25020, ex.Message, "ErwDruckBelegeManager.SendEmailBeleg"));
                druckbeleg.FehlerText = errors.GetDescriptionSummary();
            }
        }

        /// <summary>
        /// Validates, sends and then stores one mail item. MailVersandData.Insert runs on both
        /// success and failure, so each attempt leaves a record carrying its result.
        /// </summary>
        private void SendMailItem(ErwDruckBelege druckbeleg, MailVersandItem mailItem, ApplicationStateInfo errors)
        {
            var mailVersandManager = new MailVersandManager();

            try
            {
                // The log text is built once and reused in both validation messages below, so a
                // failure shows the full mail header.
                var mailLogInfo = "E-Mail:\n Absender: " + mailItem.MailFrom + "\n Adresse: " + mailItem.MailTo + "\n Adresse(CC): " + mailItem.MailToCc + "\n Adresse(BCC): " + mailItem.MailToBcc + "\n Betreff: " + mailItem.MailSubject + "\n Nachricht: " + (!String.IsNullOrEmpty(mailItem.MailBody) ? ConversionHelper.HtmlToPlainText(mailItem.MailBody) : string.Empty);
                TraceLog.LogVerbose(mailLogInfo);
                // Missing sender and missing recipient are each recorded, and either one prevents
                // sending below because the send runs only on an empty error collection.
                if (String.IsNullOrWhiteSpace(mailItem.MailFrom)) errors.Add(new ApplicationStateInfoItem(25020, "E-Mail konnte nicht versendet werden. Mail-Absender ist leer.\n" + mailLogInfo, "ErwDruckBelegeManager"));
                if (String.IsNullOrWhiteSpace(mailItem.MailTo)) errors.Add(new ApplicationStateInfoItem(25020, "E-Mail konnte nicht versendet werden. Mail-Adresse ist leer.\n" + mailLogInfo, "ErwDruckBelegeManager"));
            }
            catch (Exception ex)
            {
                TraceLog.LogError("ErwDruckBelegeManager.SendMailItem: Fehler beim TraceLog-Eintrag: " + ex.Message);
                // Only a failure while building or writing the log entry reaches this point. It is
                // rethrown to SendBeleg, which records it.
                throw;
            }
            try
            {
                if (!errors.Any())
                {
                    // The encryption protocol is chosen only when TLS is switched on, which the
                    // setting stores as -1.
                    if (druckbeleg.ErwDruckDataConfig.EmailSmtpOverTLS == -1)
                        SetEmailVerschluesselungsprotokoll(druckbeleg);
                    string mailDecrypt = string.Empty;
                    // An empty stored password is passed as an empty string and is not decrypted.
                    if (!String.IsNullOrEmpty(druckbeleg.ErwDruckDataConfig.EmailSmtpPasswort))
                        mailDecrypt = belnetor.Shared.Encryption.TrippleDESCSP.DecryptText(druckbeleg.ErwDruckDataConfig.EmailSmtpPasswort);
                    var attach = new[] { ";" };
                    var filesNames = new List<string>();
                    // MailAtt holds several attachment paths joined by semicolons. Empty entries
                    // are dropped, so "a.pdf;;b.pdf" yields two files.
                    if (!String.IsNullOrWhiteSpace(mailItem.MailAtt)) filesNames = mailItem.MailAtt.Split(attach, StringSplitOptions.RemoveEmptyEntries).ToList();
                    mailVersandManager.SendSmtpEmail(druckbeleg.ErwDruckDataConfig.EmailSmtpServer, (int)druckbeleg.ErwDruckDataConfig.EmailSmtpPort,
                                                        druckbeleg.ErwDruckDataConfig.EmailSmtpUser, mailDecrypt,
                                                        druckbeleg.ErwDruckDataConfig.EmailSmtpOverTLS == -1,
                                                        druckbeleg.ErwDruckDataConfig.EmailSmtpSkipCertValidation == -1,
                                                        mailItem.MailFrom,
                                                        mailItem.MailTo,
                                                        mailItem.MailToCc,
                                                        mailItem.MailToBcc,
                                                        mailItem.MailSubject,
                                                        mailItem.MailBody,
                                                        filesNames);
                }
                // Errors reported by the mail manager are merged, so a send that did not throw can
                // still mark the item as failed.
                if (mailVersandManager.Errors.Any())
                    errors.AddRange(mailVersandManager.Errors);
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler beim E-Mail-Versand. Fehler bei Aufruf Integration.MailVersandManager.SendSmtpEmail: " + ex.Message);
                errors.Add(new ApplicationStateInfoItem(25020, "Fehler beim E-Mail-Versand. Fehler bei Aufruf Integration.MailVersandManager.SendSmtpEmail: " + ex.Message, "ErwDruckBelegeManager"));
            }

            if (errors.Any())
            {
                TraceLog.LogError("E-Mail wurde nicht versendet. Message: " + errors.GetDescriptionSummary());
                druckbeleg.IstEmailVersendet = 2;
                // The same summary goes to the record's FehlerText and to the stored mail item, so
                // both show identical messages.
                druckbeleg.FehlerText = errors.GetDescriptionSummary();
                mailItem.Meldungen = errors.GetDescriptionSummary();
                mailItem.IstFehlgeschlagen = true;
            }
            else
            {
                TraceLog.LogVerbose("E-Mail wurde versendet.");
                // A successful item resets FehlerText to null. SendBeleg sets it again afterwards
                // if the shared collection holds any errors.
                druckbeleg.FehlerText = null;
                mailItem.IstGesendet = true;
                mailItem.GesendetDatum = DateTime.Now;
            }
            MailVersandData.Insert(_man, mailItem);
        }

        /// <summary>
        /// Renders the document into the temp folder in the e-mail format first, because the mail
        /// items attach that exported file. It then builds the items with both strategies.
        /// </summary>
        private IEnumerable<MailVersandItem> GetMailItems(ErwDruckBelege druckbeleg, ApplicationStateInfo errors)
        {
            _printEngine.ExportProzess(_man, druckbeleg.DruckProzess, druckbeleg.Benutzer, Path.GetTempPath(), druckbeleg.DateinameFormatted, druckbeleg.ErwDruckDataConfig.EmailDateiformat, druckbeleg.NamedParameters);
            ErwDruckEmailHelper.ReplaceFilenamePlatzhalterAccessCaption(druckbeleg);
            var mailListe = new List<MailVersandItem>();
            // Exactly one of the two builders adds items for a null, zero or positive limit: the
            // first returns early for a positive EmailMaxGroesse, the second for null or zero.
            GetMailItems(druckbeleg, mailListe, errors);
            GetMailItemsBySize(druckbeleg, mailListe, errors);
            return mailListe;
        }

        private IEnumerable<MailVersandItem> GetMailItems(ErwDruckBelege druckbeleg, List<MailVersandItem> mailList, ApplicationStateInfo errors)
        {
            // With a positive size limit the size-aware builder handles everything, and this
            // method adds nothing.
            if (druckbeleg.ErwDruckDataConfig.EmailMaxGroesse != null)
                if (druckbeleg.ErwDruckDataConfig.EmailMaxGroesse.Value > 0)
                    return mailList;

            var attachments = new List<String>();
            // Single sending gives the main file its own mail. Otherwise it, or the file when the
            // flag is unset, goes into the shared attachment list.
            if (druckbeleg.ErwDruckDataConfig.EmailBelegEinzelversand != null)
                if (druckbeleg.ErwDruckDataConfig.EmailBelegEinzelversand.Value)
                    mailList.Add(ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted, new List<string> { druckbeleg.FullDateinameFormatted }, _useCommunicationPackage, ref errors));
                else
                    attachments.Add(druckbeleg.FullDateinameFormatted);
            else
                attachments.Add(druckbeleg.FullDateinameFormatted);

            if (druckbeleg.Dokumente != null && druckbeleg.Dokumente.Any())
            {
                foreach (var dokument in druckbeleg.Dokumente.Where(p => p.Modus == DokumentModus.Email))
                {
                    // A document with its own recipient gets an extra mail to that address. It is
                    // still handled below as a single mail or shared attachment for the regular
                    // recipients.
                    if (!String.IsNullOrWhiteSpace(dokument.EmailAdresseEmpfaenger))
                    {
                        var testmail = ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted, new List<string> { dokument.Zieldatei }, _useCommunicationPackage, ref errors);
                        testmail.MailTo = dokument.EmailAdresseEmpfaenger;
                        mailList.Add(testmail);
                    }
                    if (dokument.IstEmailEinzelversand) mailList.Add(ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted, new List<string> { dokument.Zieldatei }, _useCommunicationPackage, ref errors));
                    else attachments.Add(dokument.Zieldatei);
                }
            }
            // All non-single files go out together in one mail, which is added only when at least
            // one file is collected.
            if (attachments.Any()) mailList.Add(ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted, attachments, _useCommunicationPackage, ref errors));
            return mailList;
        }

        private IEnumerable<MailVersandItem> GetMailItemsBySize(ErwDruckBelege druckbeleg, List<MailVersandItem> mailList, ApplicationStateInfo errors)
        {
            //Wenn die Property nicht gesetzt ist (oder 0) ist, die Prüfung nicht notwendig
            //da die Belege schon im vorherigen Schritt nach mails-Liste gespeichert wurden.
            if (druckbeleg.ErwDruckDataConfig.EmailMaxGroesse == null) return mailList;
            if (druckbeleg.ErwDruckDataConfig.EmailMaxGroesse.Value == 0) return mailList;

            var attachments = new List<String>();
            var fileInfo = new FileInfo(druckbeleg.FullDateinameFormatted);
            // The file length in bytes is divided by 1,000,000, so 2,500,000 bytes counts as 2.5
            // and is compared directly with EmailMaxGroesse.
            decimal size = fileInfo.Length.ToDecimal() / 1000000;
            // With single sending the main file gets its own mail without any size check.
            // Otherwise a main file over the limit stops the whole build with an error, before any
            // documents are added.
            if (druckbeleg.ErwDruckDataConfig.EmailBelegEinzelversand != null)
                if (druckbeleg.ErwDruckDataConfig.EmailBelegEinzelversand.Value)
                    mailList.Add(ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted,
                                    new List<string> { druckbeleg.FullDateinameFormatted }, _useCommunicationPackage, ref errors));
                else
                {
                    if (size > druckbeleg.ErwDruckDataConfig.EmailMaxGroesse.Value)
                    {
                        errors.Add(new ApplicationStateInfoItem(25020, "E-Mail konnte nicht versendet werden. Mail-Anhang ist zu groß.\n", "ErwDruckBelegeManager"));
                        return mailList;
                    }
                    attachments.Add(druckbeleg.FullDateinameFormatted);
                }
            else
            {
                if (size > druckbeleg.ErwDruckDataConfig.EmailMaxGroesse.Value)
                {
                    errors.Add(new ApplicationStateInfoItem(25020, "E-Mail konnte nicht versendet werden. Mail-Anhang ist zu groß.\n", "ErwDruckBelegeManager"));
                    return mailList;
                }
                attachments.Add(druckbeleg.FullDateinameFormatted);
            }

            // Documents are packed into mails in order. Each one's Size is added to the running
            // total, and when the total passes the limit the batch collected so far is sent as one
            // mail and a new batch starts with this document.
            if (druckbeleg.Dokumente != null)
            {
                foreach (var dokument in druckbeleg.Dokumente.Where(p => p.Modus == DokumentModus.Email))
                {
                    if (!String.IsNullOrWhiteSpace(dokument.EmailAdresseEmpfaenger))
                    {
                        var testmail = ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted, new List<string> { dokument.Zieldatei }, _useCommunicationPackage, ref errors);
                        testmail.MailTo = dokument.EmailAdresseEmpfaenger;
                        mailList.Add(testmail);
                    }
                    if (dokument.IstEmailEinzelversand)
                    {
                        mailList.Add(ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted,
                                                                                new List<string> { dokument.Zieldatei }, _useCommunicationPackage, ref errors));
                    }
                    else
                    {
                        // Example with limit 3: main file 2.5 plus a document of 1.0 gives 3.5, so
                        // the main file goes out alone and the document starts a new batch at 1.0.
                        size = size + dokument.Size;
                        if (size > druckbeleg.ErwDruckDataConfig.EmailMaxGroesse.Value)
                        {

                            mailList.Add(ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted,
                                                                                 attachments, _useCommunicationPackage, ref errors));
                            // After the split, the running total restarts with this document's
                            // size, so it must fit the limit on its own.
                            size = dokument.Size;
                            attachments = new List<string>();
                        }
                        if (size <= druckbeleg.ErwDruckDataConfig.EmailMaxGroesse.Value)
                        {
                            attachments.Add(dokument.Zieldatei);
                        }
                        else
                        {
                            // A single document larger than the limit is not attached anywhere and
                            // is recorded as an error, which stops all mails from being sent.
                            errors.Add(new ApplicationStateInfoItem(25020, "E-Mail konnte nicht versendet werden. Mail-Anhang ist zu groß.\n", "ErwDruckBelegeManager"));
                        }
                    }
                }
            }
            // Whatever remains in the last batch is sent as the final mail.
            if (attachments.Any()) mailList.Add(ErwDruckEmailHelper.GetEmailVersandItem(_man, druckbeleg, druckbeleg.DateinameFormatted, attachments, _useCommunicationPackage, ref errors));
            return mailList;
        }

        /// <summary>
        /// Returns the cached configuration or loads and caches it. A missing configuration throws
        /// and is not cached, so the next record with the same basis queries again and fails again.
        /// </summary>
        private ErwDruckDataConfig GetDruckDataConfig(int grundlagenId)
        {
            if (_druckDataConfigs.ContainsKey(grundlagenId))
                return _druckDataConfigs[grundlagenId];
            var druckconfig = ErwDruckDataConfigData.Get(_man, grundlagenId);
            if (druckconfig == null) throw new OfficeLineException(string.Format("Druckeinstellung für {0} kann nicht ermittelt werden.", grundlagenId));
            _druckDataConfigs.Add(grundlagenId, druckconfig);
            return druckconfig;
        }

        private DruckProcess GetDruckprozess(ErwDruckBelege item)
        {
            // The BANOpShDokumente entry type uses the BA process type, and all other entry types
            // use the normal one.
            var druckProcessTyp = item.Erfassungsart == Erfassungsart.BANOpShDokumente
                                    ? DruckProcessTyp.BA
                                    : DruckProcessTyp.Normal;

            var report = "";
            int tan;
            // A positive target process number takes precedence along with its target report.
            // Otherwise the regular process number is used, with 0 when it is unset, along with
            // the regular report.
            if (item.ErwDruckDataConfig.DruckprozessTANZiel > 0)
            {
                tan = item.ErwDruckDataConfig.DruckprozessTANZiel.GetValueOrDefault();
                if (!String.IsNullOrWhiteSpace(item.ErwDruckDataConfig.ReportZiel))
                    report = item.ErwDruckDataConfig.ReportZiel;
            }
            else
            {
                tan = item.ErwDruckDataConfig.DruckprozessTAN.GetValueOrDefault();
                if (!String.IsNullOrWhiteSpace(item.ErwDruckDataConfig.Report))
                    report = item.ErwDruckDataConfig.Report;
            }

            // A missing process throws here, and PreparePrint turns that into a failed record.
            var process = DruckProcessData.GetDruckprozess(_man, druckProcessTyp, tan) ?? throw new OfficeLineException(25020, string.Format("Kein Druckprozess für die Grundlage {0} hinterliegt.", item.GrundlagenId));

            // With a report name set, only print items whose BerichtName matches exactly are kept.
            // Without one, all items of the process remain.
            if (!String.IsNullOrWhiteSpace(report))
            {
                // The loop runs backwards so that RemoveAt does not shift the indexes of entries
                // still to be visited.
                for (int i = process.Drueckbelege.Count - 1; i >= 0; i--)
                {
                    if (process.Drueckbelege[i].BerichtName != report)
                        process.Drueckbelege.RemoveAt(i);

                }
            }

            // Fails when the filter, or the process itself, leaves no print item, because there
            // would be nothing to render.
            if (!process.Drueckbelege.Any())
                throw new OfficeLineException(25020, string.Format("Es kann kein Druckbeleg für die Grundlage {0} ermittelt werden.", item.GrundlagenId));


            return process;
        }

        /// <summary>
        /// Maps the configured protocol name to ServicePointManager.SecurityProtocol. Names not in
        /// the list fall back to SystemDefault, and the method does nothing unless TLS is enabled
        /// with -1.
        /// </summary>
        private static void SetEmailVerschluesselungsprotokoll(ErwDruckBelege druckbeleg)
        {
            if (druckbeleg.ErwDruckDataConfig.EmailSmtpOverTLS == -1)
            {
                switch (druckbeleg.ErwDruckDataConfig.EmailVerschluesselungsprotokoll)
                {
                    case "SystemDefault":
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault;
                        break;
                    case "SSL3":
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Ssl3;
                        break;
                    case "TLS1":
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls;
                        break;
                    case "TLS11":
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11;
                        break;
                    case "TLS12":
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                        break;
                    case "TLS13":
                        ServicePointManager.SecurityProtocol = (SecurityProtocolType)12288;
                        break;
                    default:
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.SystemDefault;
                        break;
                }
            }
        }
    }
}
