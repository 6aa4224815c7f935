/*
 * Adds e-mail details to each print document in the print settings, which arrive as a JSON string,
 * and returns the updated settings as JSON. Execute walks the documents and calls
 * PrepareEmailInformation for each one that has a type ID. That method loads the document and
 * picks an e-mail template. It may take the subject from a per-account column, replaces
 * placeholders and adds SMTP settings from USysSetup. After the loop, protocol rows for the
 * current connection are deleted. On any exception the run is cancelled with the exception message
 * and the input parameters are returned unchanged.
 */
using System;
using System.Linq;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.PrintEngine.Print;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Printing;
using Renlarex.Shared.RealTimeData.Common.EMail;
using Renlarex.OfficeLine.Wawi.PrintEngine;
using Renlarex.Core.Tools;
using belnetor.Shared;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using System.Runtime.CompilerServices;
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Sage100.Wawi.ErwDruck.Helper;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.ErwDruck.RealTimeData.MacroProcesses
{
    public class PrepareSendEmail : MacroProcessBase
    {
        private WawiPrintService _wawiPrintService;

        /// <summary>
        /// Key under which Execute returns the updated print settings JSON; internal so other code
        /// in the assembly can read the result with the same name.
        /// </summary>
        internal const string ParameterNamePrinterSettingsOUT = "_PrinterSettingsOUT";

        public PrepareSendEmail()
            : base()
        {
            _wawiPrintService = new WawiPrintService();
        }

        protected override string Name
        {
            get { return "PrepareSendEMail"; }                                                            //Name des Macro Processes
                
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            // Not run here: it is handed to PrepareEmailInformation and executed per document only
            // after the column check, with @Mandant bound to the client ID and @Kto to the
            // document's account.
            string query = "SELECT USER_EmailBetreff FROM ELBELORKontokorrent where Mandant = @Mandant and  Kto = @Kto";
            NamedParameters result = null;

            try
            {
                // Reset first so a successful run reports no cancellation, whatever values the
                // caller passed in by ref.
                cancel = false;
                cancelMessage = string.Empty;


                //Parameter aus den Übergabe-Parametern holen   
                NamedParameter pPrinterSettings = parameters.TryGetItem("_PrinterSettings");


                //Druckdokumente aus JSON laden
                PrintDocuments printDocuments = new PrintDocuments();
                // Any exception while loading, for example from malformed JSON, goes to the catch
                // block, so no document gets e-mail information.
                printDocuments.LoadFromJSONString(pPrinterSettings.Value);

                foreach (var printDocument in printDocuments)
                {
                    // Documents without a type ID pass through to the output JSON without e-mail
                    // information.
                    if (printDocument.PrintDocumentTypeID == null)
                    {
                        continue;
                    }

                    int documentId = printDocument.DmsDocumentLinkIntKey1;
                    // Every type value other than Verkauf is treated as Einkauf, so the document
                    // is then loaded as a purchase document.
                    Erfassungsart erfassungsart = printDocument.PrintDocumentType == (int)Erfassungsart.Verkauf ? Erfassungsart.Verkauf : Erfassungsart.Einkauf;
                    string bericht = printDocument.ReportName;

                    Ansprechpartnerzuordnung ansprechpartnerTyp = BelegFunctions.AnsprechpartnerTyp(Mandant, erfassungsart, printDocument.PrintDocumentTypeID);        //Ansprechpartnerzuordnungstyp holen

                    PrepareEmailInformation(printDocument, documentId, erfassungsart, ansprechpartnerTyp, query, bericht);
                }

                string dmlStatement = "Delete from tELBELORProtokoll where ConnID = @ConnID";
                // Runs once after all documents, limited to the current connection ID, so rows of
                // other connections stay in place.
                Mandant.MainDevice.Execute(dmlStatement, new { ConnID = Mandant.MultiUserServiceMain.ConnectionId });

                // Serialized after the loop so the EMailInformation set on each document is part
                // of the returned JSON.
                string printerSettingInformation = printDocuments.ToJSONString();

                //Rückgabeparameter setzen      
                result = new NamedParameters();
                result.SetParameter(ParameterNamePrinterSettingsOUT, printerSettingInformation);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
            

            return result;
            
        }

        protected override void Prepare()
        {
        }

        /// <summary>
        /// Loads the document by belegId, which the caller takes from DmsDocumentLinkIntKey1.
        /// Returns early without setting EMailInformation when neither the editor nor the "*"
        /// fallback has a template.
        /// </summary>
        private void PrepareEmailInformation(PrintDocument printDocument, int belegId, Erfassungsart erfassungsart, Ansprechpartnerzuordnung ansprechpartnerTyp, string qry, string bericht)
        {       
            string eMailText = string.Empty;
            string eMailAnEmpfaenger = string.Empty;
            string eMailBetreff = string.Empty;     

            using (var beleg = new Beleg(Mandant, erfassungsart))
            {
                beleg.Load(belegId);

                string spracheBeleg = beleg.Sprache;
                string bearbeiter = beleg.Bearbeiter;

                var templateItem = Mandant.MainDevice.Entities.EmailTexte.GetItem(bearbeiter, spracheBeleg, (int)ansprechpartnerTyp, Mandant.Id);
                // Fallback order: if editor "MM" has no template for the document's language and
                // contact type, the "*" entry for the same language and type is used.
                if (templateItem == null) templateItem = Mandant.MainDevice.Entities.EmailTexte.GetItem("*", spracheBeleg, (int)ansprechpartnerTyp, Mandant.Id);

                if (templateItem == null)
                    return;

                if (templateItem != null)
                {
                    // The HTML text wins whenever it has any non-whitespace content; the plain
                    // text is used only otherwise.
                    if (!string.IsNullOrWhiteSpace(templateItem.EMailTextHTMLValue))
                        eMailText = templateItem.EMailTextHTMLValue;
                    else
                        eMailText = templateItem.EMailTextValue;

                    eMailAnEmpfaenger = templateItem.EMailAnValue;
                    eMailBetreff = templateItem.EMailBetreff;
                }

                //SQL Prüfung durchführen -->   Steuerung USER_EmailBetreff
                string sqlquery = null;
                // Checks that USER_EmailBetreff exists in the catalog named by the connection
                // name, so the subject query is only run where the column is present.
                string sqlquery1 = "SELECT * FROM INFORMATION_SCHEMA.COLUMNS where Table_Catalog = @Table and TABLE_NAME = 'ELBELORKontokorrent' and COLUMN_NAME ='USER_EmailBetreff'";
                var execute = Mandant.MainDevice.QueryFirstOrDefault<string>(sqlquery1, new { Table = Mandant.ConnectionName() });
                if (execute != null)
                    sqlquery = Mandant.MainDevice.QueryFirstOrDefault<string>(qry, new { Mandant = Mandant.Id, Kto = beleg.A0Konto });

                // The template subject is used when the column is missing or the account query
                // yields null. An empty string from the account row is not null and replaces the
                // template subject.
                eMailBetreff = sqlquery ?? templateItem.EMailBetreff;                   // sqlquery = null, DS enthält kein USER_EmailBetreff

                //Platzhalter-Werte im Email-Text ersetzen
                if (!string.IsNullOrWhiteSpace(eMailText))
                    eMailText = ErwDruckHelper.ReplacePlatzhalterEmail(Mandant, beleg, eMailText, bericht);

                //Platzhalter-Werte im Email-Betreff ersetzen  
                if (!string.IsNullOrWhiteSpace(eMailBetreff))
                    eMailBetreff = ErwDruckHelper.ReplacePlatzhalterEmail(Mandant, beleg, eMailBetreff, bericht);

                //Daten aus Tabelle USysSetup holen 
                string qry1 = "SELECT Property, Value FROM USysSetup WHERE Token = @Token";
                // The case-insensitive comparer makes keys like "port" and "Port" collide. Such a
                // duplicate makes ToDictionary throw, and Execute then cancels the whole run.
                var dataSetupTable = Mandant.MainDevice
                    .Query<(string Property, string Value)>(qry1, new { Token = "MailSettings" })
                    .ToDictionary(r => r.Property, r => r.Value, StringComparer.OrdinalIgnoreCase);

                EMailInformationenDialog eMailInformationenDialog = new EMailInformationenDialog();

                eMailInformationenDialog.Belegart = (int)ansprechpartnerTyp;
                eMailInformationenDialog.EMailText = eMailText;
                eMailInformationenDialog.EMailBetreff = eMailBetreff;
                eMailInformationenDialog.EMailAdresseEmpfaenger = templateItem.EMailAnValue;
                // The address selection is read from the print document's third parameter (index
                // 2) and converted to int.
                eMailInformationenDialog.AdresseAuswahl = ConversionHelper.ToInt32(printDocument.Parameters[2].Value);
                eMailInformationenDialog.Anrede = templateItem.EMailAnspracheValue;

                eMailInformationenDialog.SMTPClientId = dataSetupTable.TryGetValueEx("ClientID");
                // Authentifizierung and Port are stored as text in USysSetup and converted to int
                // here. The other SMTP values are passed on as strings.
                eMailInformationenDialog.SMTPAuthentifizierung = ConversionHelper.ToInt32(dataSetupTable.TryGetValueEx("Authentifizierung"));
                eMailInformationenDialog.SMTPPort = ConversionHelper.ToInt32(dataSetupTable.TryGetValueEx("Port"));
                eMailInformationenDialog.SMTPRedirectUri = dataSetupTable.TryGetValueEx("RedirectURI");
                eMailInformationenDialog.SMTPServer = dataSetupTable.TryGetValueEx("Server");
                eMailInformationenDialog.SMTPTenantId = dataSetupTable.TryGetValueEx("TenantID");

                // The information is attached to the document itself; Execute later serializes it
                // with the rest of the print settings.
                printDocument.EMailInformation = eMailInformationenDialog;
            }
        }
    }
}
