/*
 * Queues documents for extended print control and fills placeholders in file name and e-mail
 * templates. AddErwDruck loads the document header through GetBeleg and fetches the configurations
 * that match it. It keeps those that pass the print process, report and user filters, and inserts
 * one ErwDruckBelege row for each. Any channel (print, export, e-mail) that a configuration leaves
 * unset is pre-marked as done. CreateSemaphore takes an exclusive write lock on a queued document.
 * The ReplacePlatzhalterBeleg overloads fill curly-brace placeholders and ReplacePlatzhalterEmail
 * fills square-bracket ones; both take the document type text from GetBelegartBezeichnungReport
 * and translate it when the document language is not "D".
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace belnetor.Sage100.Wawi.ErwDruck.Helper
{
    public static class ErwDruckHelper
    {

        /// <summary>
        /// Creates no row if the document cannot be loaded, or if no configuration or none of them
        /// passes the filters.
        /// </summary>
        public static void AddErwDruck(Renlarex.OfficeLine.Engine.Mandant mandant, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart erfassungsart, int belId, int druckprozessTAN, string report, string username)
        {
            DruckAbfBeleg beleg = GetBeleg(mandant, erfassungsart, belId);

            if (beleg == null)
                return;
            
            var data = ErwDruckDataConfigData.Get(mandant, beleg);

            if (!data.Any())
                return;

            foreach (var config in data)
            {
                // A configuration with a print process TAN of zero or less applies to every
                // process; a positive value limits it to that one process.
                if (config.DruckprozessTAN > 0 && config.DruckprozessTAN != druckprozessTAN)
                    continue;


                // An empty configured report matches any report. Otherwise the names must be equal
                // ignoring case, or at least their parts before the first dot must match. For
                // example, "Rechnung.rpt" and "Rechnung.Kopie" both give "Rechnung" and are
                // accepted.
                if (!string.IsNullOrWhiteSpace(config.Report) && config.Report.ToLower() != report.ToLower())
                {
                    var reportString = config.Report.Split('.');
                    var reportStringQuery = report.Split('.');
                    if (reportString[0].ToLower() != reportStringQuery[0].ToLower())
                    {
                        continue;
                    }
                }

                // The user list only restricts when it has entries; an empty list lets every user
                // through.
                if (config.UserConfig.Any())
                {
                    if (!config.UserConfig.Any(n => n.Benutzer.ToLower() == username.ToLower()))
                    {
                        continue;
                    }
                }


                ErwDruckBelege insert = new ErwDruckBelege
                {
                    Mandant = mandant.Id,
                    BelID = belId,
                    Erfassungsart = erfassungsart,
                    Benutzer = username,
                    Datum = DateTime.Now,
                    BelegStatusDatum = erfassungsart == Erfassungsart.Auftrag ? mandant.MainDevice.Entities.VKBelege.GetItem(belId, mandant.Id).StatusDatumValue : mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, belId).StatusDatumValue,
                    GrundlagenId = config.ID
                };

                // Because && binds tighter than ||, this is true when no printer is set or when
                // both the original and copy counts are zero. Even then, printing counts as done
                // only when no document configuration uses the Druck mode.
                if (string.IsNullOrWhiteSpace(config.Drucker) || config.AnzahlOriginale == 0 && config.AnzahlKopien == 0)
                    if (!config.DocumentConfig.Any(p => p.Modus == DokumentModus.Druck))
                        insert.IstGedruckt = 1;

                // Export counts as done only when path, file name and file format are all empty.
                if (string.IsNullOrWhiteSpace(config.ExportPfad) && string.IsNullOrWhiteSpace(config.ExportDateiname) && string.IsNullOrWhiteSpace(config.ExportDateiformat))
                    insert.IstExportiert = 1;

                if (string.IsNullOrWhiteSpace(config.EmailAbsender) && string.IsNullOrWhiteSpace(config.EmailSmtpServer) && string.IsNullOrWhiteSpace(config.EmailSmtpPort.ToString()) && string.IsNullOrWhiteSpace(config.EmailDateiname) && string.IsNullOrWhiteSpace(config.ExportDateiformat))
                    insert.IstEmailVersendet = 1;

                // A configuration with all three channels already done would leave nothing to
                // process, so no row is written for it.
                if (insert.IstExportiert == 1 && insert.IstGedruckt == 1 && insert.IstEmailVersendet == 1)
                {
                    continue;
                }

                ErwDruckBelegeData.Insert(mandant, insert);
            }
        }

        /// <summary>
        /// The lock key is "Beleg (EK)" for Bestellung and "Beleg (VK)" for any other kind, and the
        /// document id is the locked item. A failed lock throws, and that exception is caught and
        /// logged here like any other. In that case item.Semaphore is not assigned, so callers find
        /// out about the failure only through that property.
        /// </summary>
        public static void CreateSemaphore(Mandant mandant, ErwDruckBelege item)
        {
            try
            {
                string belKey = "Beleg (" + (item.Erfassungsart == Erfassungsart.Bestellung ? "EK" : "VK") + ")";
                Semaphore semaphore = mandant.MultiUserServiceMain.AquireSemaphore(belKey, item.BelID.ToString(), SemaphoreLockMode.WriteExclusive);

                if (semaphore.Failed)
                    throw new OfficeLineException(25020, "Erw. Drucksteuerung: " + semaphore.LockDescription);

                item.Semaphore = semaphore;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }


        /// <summary>
        /// Copies the header fields that configuration matching needs into a DruckAbfBeleg. It
        /// returns null when the provider finds no document.
        /// </summary>
        private static DruckAbfBeleg GetBeleg(Mandant mandant, Erfassungsart erfassungsart, int belID)
        {
            var _belegProvider = new AbfBelegDataProvider();
            var beleg = _belegProvider.GetBeleg(mandant, erfassungsart, belID, false);

            if (beleg == null)
                return null;

            DruckAbfBeleg result = null;

            result = new DruckAbfBeleg
            {
                BelID = belID,
                Belegkennzeichen = beleg.Kennzeichen,
                Kto = beleg.A0Konto,
                Versandart = beleg.Versand,
                Belegjahr = beleg.Belegjahr,
                KtoMatchcode = beleg.A0Matchcode,
                Periode = beleg.Periode,
                Vorgang = beleg.VorgangsHandle,
                Belegnummer = beleg.Belegnummer,
                Erfassungsart = erfassungsart,
                Referenznummer = beleg.Referenznummer,
                ReferenzBelId = beleg.HandleReferenzbeleg,
                Sprache = beleg.Sprache
            };

            string result1 = string.Empty;

            // The report name of the document type comes from the purchase type table for
            // Bestellung and from the sales type table otherwise.
            result1 = erfassungsart == Erfassungsart.Bestellung ? BelegartenData.GetEk(mandant, beleg.Kennzeichen, false).BezeichnungReport : BelegartenData.GetVk(mandant, beleg.Kennzeichen, false).BezeichnungReport;
            result.BelegartVariante = result1;

            var kontokorrent = mandant.MainDevice.Entities.Kontokorrent.GetItem(result.Kto, mandant.Id);

            // Account group and invoice circle are filled only when the account record exists;
            // otherwise those fields keep their defaults.
            if (kontokorrent != null)
            {
                result.KtoGruppe = kontokorrent.GruppeValue;
                result.Rechnungskreis = kontokorrent.RechnungskreisValue;
            }

            return result;
        }

        /// <summary>
        /// Text without "{" is returned unchanged. Placeholders with no matching rule stay in the
        /// text as they are.
        /// </summary>
        public static string ReplacePlatzhalterBeleg(Mandant mandant, Beleg beleg, string text, string bericht)
        {
            if (!text.Contains("{"))
                return text;   

            text = text.Replace("{Mandant}", ConversionHelper.ToString(mandant.Id));
            text = text.Replace("{Belegjahr}", ConversionHelper.ToString(beleg.Belegjahr));
            text = text.Replace("{Belegnummer}", ConversionHelper.ToString(beleg.Belegnummer));
            text = text.Replace("{Vorgang}", ConversionHelper.ToString(beleg.VorgangsHandle));
            text = text.Replace("{A0Empfaenger}", ConversionHelper.ToString(beleg.A0Konto));
            text = text.Replace("{Periode}", ConversionHelper.ToString(beleg.Periode));
            text = text.Replace("{A0Matchcode}", ConversionHelper.ToString(beleg.A0Matchcode));
            text = text.Replace("{Zeitstempel}", ConversionHelper.ToString(DateTime.Now.ToString("yyyyMMddHHmmss")));
            text = text.Replace("{Erfassungsart}", beleg.Erfassungsart == Erfassungsart.Bestellung ? "EK" : "VK");

            // The customer-specific placeholder is replaced only when the user property exists and
            // has a non-empty value.
            if (beleg.UserProperties.Contains("USER_KundenSpezifischerPlatzhalter") && !string.IsNullOrEmpty((ConversionHelper.ToString(beleg.UserProperties["USER_KundenSpezifischerPlatzhalter"].Value))))
            {          
                text = text.Replace("{KundenSpezifischerPlatzhalter}", ConversionHelper.ToString(beleg.UserProperties["USER_KundenSpezifischerPlatzhalter"].Value));
            }

            // When a reference document exists and loads, its number is used for the reference
            // placeholders. The two replacements after this block then find nothing left, so the
            // document's own year and number are only a fallback.
            if (beleg.HandleReferenzbeleg != 0)
            {
                var _belegProvider = new AbfBelegDataProvider();
                var belegRef = _belegProvider.GetBeleg(mandant, beleg.Erfassungsart, beleg.HandleReferenzbeleg, false);

                if (belegRef != null)
                {
                    text = text.Replace("{ReferenzBelegnummer}", ConversionHelper.ToString(belegRef.Belegnummer));
                    text = text.Replace("{ReferenzBelegnummerFormatiert}", ConversionHelper.ToString(belegRef.Belegjahr) + "-" + ConversionHelper.ToString(belegRef.Belegnummer));
                }

            }
            text = text.Replace("{ReferenzBelegnummer}", ConversionHelper.ToString(beleg.Belegnummer));
            text = text.Replace("{ReferenzBelegnummerFormatiert}", ConversionHelper.ToString(beleg.Belegjahr) + "-" + ConversionHelper.ToString(beleg.Belegnummer));

            if (!string.IsNullOrWhiteSpace(beleg.Referenznummer))
                text = text.Replace("{Referenznummer}", ConversionHelper.ToString(beleg.Referenznummer));

            string belegart = GetBelegartBezeichnungReport(beleg, bericht);

            // Language "D" uses the type text as is. Any other language passes it through the
            // translation service for that language code.
            if (beleg.Sprache == "D")
            {
                text = text.Replace("{BelegartVariante}", belegart);
                text = text.Replace("{Berichtsbezeichnung}", belegart);
            }
            else
            {
                text = text.Replace("{BelegartVariante}", mandant.TranslationService.GetTranslation(beleg.Sprache, belegart));
                text = text.Replace("{Berichtsbezeichnung}", mandant.TranslationService.GetTranslation(beleg.Sprache, belegart));
            }

            // The format runs from just after "=" up to the last character of the text, and that
            // character is dropped as the closing brace. So this placeholder has to end the text.
            // For example, "Datei_{Zeitstempel:=yyyyMMdd}" gives the format "yyyyMMdd", and the
            // whole placeholder is replaced by the current date in that format. The plain
            // "{Zeitstempel}" replacement above does not touch this form.
            if (text.Contains("{Zeitstempel:="))
            {
                var index = text.IndexOf("{Zeitstempel:=");
                string zeitstempelcut = text.Substring(index, text.Length - index);
                index = zeitstempelcut.IndexOf("=") + 1;
                string form = zeitstempelcut.Substring(index, zeitstempelcut.Length - index - 1);
                text = text.Replace(zeitstempelcut, ConversionHelper.ToString(DateTime.Now.ToString(form)));
            }

            return text;
        }

        /// <summary>
        /// The template is the export file name for Export and the e-mail file name for Email; any
        /// other mode starts from an empty string. If the document cannot be loaded, the template
        /// is returned with its placeholders unfilled. The report name comes from the first print
        /// document of the item's print process.
        /// </summary>
        public static string ReplacePlatzhalterBeleg(Mandant mandant, ErwDruckBelege item, ExecuteMode executeMode)
        {
            var result = string.Empty;

            if(executeMode == ExecuteMode.Export)
                result = item.ErwDruckDataConfig.ExportDateiname;
            else if(executeMode == ExecuteMode.Email)
                result = item.ErwDruckDataConfig.EmailDateiname;

            var _belegProvider = new AbfBelegDataProvider();
            var belegRef = _belegProvider.GetBeleg(mandant, item.Erfassungsart, item.BelID, false);

            if (belegRef == null)
                return result;

            string bericht = item.DruckProzess.Drueckbelege.FirstOrDefault().BerichtName;

            result = ReplacePlatzhalterBeleg(mandant, belegRef, result, bericht);           

            return result;
        }

        /// <summary>
        /// Text without "[" is returned unchanged. Errors are logged and then thrown again to the
        /// caller.
        /// </summary>
        public static string ReplacePlatzhalterEmail(Mandant mandant, Beleg beleg, string text, string bericht)
        {
            try
            {
                if (!text.Contains("["))
                    return text;

                string[] textCut = text.Split(' ');
                // A leading "[Belegnummer]" token is removed only when it is the first
                // space-separated word of the text. After that, runs of whitespace are collapsed
                // and the ends trimmed. For example, "[Belegnummer]  Rechnung   [Referenznummer]"
                // becomes "Rechnung [Referenznummer]" before any value is filled in.
                if (textCut.Any() && textCut[0] == "[Belegnummer]")
                {
                    var index = text.IndexOf(textCut[0]);

                    if (index == 0)
                        text = text.Remove(index, textCut[0].Length);
                }

                text = Regex.Replace(text, @"\s+", " ");
                text = text.Trim();

                // With no reference number, "[Referenznummer]" falls back to year and number
                // joined by a hyphen, the same form as "[Belegnummer]".
                if (!string.IsNullOrWhiteSpace(beleg.Referenznummer))
                    text = text.Replace("[Referenznummer]", ConversionHelper.ToString(beleg.Referenznummer));
                else
                    text = text.Replace("[Referenznummer]", ConversionHelper.ToString(beleg.Belegjahr) + "-" + ConversionHelper.ToString(beleg.Belegnummer));


                text = text.Replace("[Vorgangsnummer]", ConversionHelper.ToString(beleg.VorgangsHandle));
                text = text.Replace("[Ansprechpartner]", ConversionHelper.ToString(beleg.Bearbeiter));
                text = text.Replace("[Belegnummer]", ConversionHelper.ToString(beleg.Belegjahr) + "-" + ConversionHelper.ToString(beleg.Belegnummer));
                text = text.Replace("[Belegdatum]", ConversionHelper.ToDateTime(beleg.Belegdatum).ToString("dd.MM.yyyy"));
                text = text.Replace("[Druckdatum]", ConversionHelper.ToDateTime(beleg.StatusDatum).ToString("dd.MM.yyyy"));
                text = text.Replace("[Lieferdatum]", ConversionHelper.ToDateTime(beleg.Liefertermin).ToString("dd.MM.yyyy"));
                text = text.Replace("[Lieferwoche]", ConversionHelper.ToString(beleg.Lieferwoche));
                text = text.Replace("[Ihr Zeichen]", ConversionHelper.ToString(beleg.Referenzzeichen));
                text = text.Replace("[Ihre Belegnummer]", ConversionHelper.ToString(beleg.Referenznummer));
                text = text.Replace("[Bearbeiter]", ConversionHelper.ToString(beleg.Bearbeiter));

                // "[Vertreter]" is filled only for Auftrag; for other kinds it stays in the text.
                // The account number is the invoice recipient for sales and the invoice issuer
                // otherwise.
                if (beleg.Erfassungsart == Erfassungsart.Auftrag)
                {
                    text = text.Replace("[Vertreter]", beleg.VKVertreter);
                    text = text.Replace("[Kontokorrentnummer]", ConversionHelper.ToString(beleg.VKRechnungsempfaenger));
                }
                else
                {
                    text = text.Replace("[Kontokorrentnummer]", ConversionHelper.ToString(beleg.EKRechnungsersteller));
                }            

                var adress = mandant.MainDevice.Entities.Adressen.GetItem(beleg.A1AdressNummer, mandant.Id);
                if (adress != null)
                {
                    var lieferanschrift = mandant.AdressManager.AdressFormatter.Format(adress);
                    text = text.Replace("[Lieferanschrift]", lieferanschrift);
                }

                string countryString = string.Empty;
                string adressOrtString = string.Empty;
                string adressNameString = string.Empty;

                // Country, place and name come from the A1 address when it has a first name line,
                // and from the A0 address otherwise.
                if(!string.IsNullOrWhiteSpace(beleg.A1Name1))
                {
                    countryString = GetBezeichnungLand(beleg.A1Land, mandant);
                    adressOrtString = beleg.A1Ort;
                    adressNameString = beleg.A1Name1;
                }
                else
                {
                    countryString = GetBezeichnungLand(beleg.A0Land, mandant);
                    adressOrtString = beleg.A0Ort;
                    adressNameString = beleg.A0Name1;
                }
                string belegart = GetBelegartBezeichnungReport(beleg, bericht);

                var versand = mandant.MainDevice.Entities.Gruppen.GetItem(40008, beleg.Versand, 0, mandant.Id);

                if (beleg.Sprache == "D")
                {
                    text = text.Replace("[Lieferbedingungen]", beleg.Lieferbedingung);
                    text = text.Replace("[Lieferland]", countryString);
                    text = text.Replace("[Lieferort]", adressOrtString);
                    text = text.Replace("[Liefername]", adressNameString);
                    text = text.Replace("[Belegart]", belegart);
                    text = text.Replace("[Versandart]", ConversionHelper.ToString(versand));
                }
                else
                {
                    // For other languages, delivery terms, country, document type and shipping
                    // method are translated, while place and name are used as they are.
                    if (text.Contains("[Lieferbedingungen]"))
                        text = text.Replace("[Lieferbedingungen]", mandant.TranslationService.GetTranslation(beleg.Sprache, beleg.Lieferbedingung));
                    if (text.Contains("[Lieferland]"))
                        text = text.Replace("[Lieferland]", mandant.TranslationService.GetTranslation(beleg.Sprache, countryString));
                    if (text.Contains("[Lieferort]"))
                    {
                        text = text.Replace("[Lieferort]", adressOrtString);
                    }
                    if (text.Contains("[Liefername]"))
                        text = text.Replace("[Liefername]", adressNameString);
                    if (text.Contains("[Belegart]"))
                        text = text.Replace("[Belegart]", mandant.TranslationService.GetTranslation(beleg.Sprache, belegart));
                    if (text.Contains("[Versandart]"))
                        text = text.Replace("[Versandart]", mandant.TranslationService.GetTranslation(beleg.Sprache, ConversionHelper.ToString(versand)));
                }

                var ticketid = string.Empty;
                if(beleg.UserProperties.Any(b => b.Name == "USER_TicketID") &&
                    !string.IsNullOrEmpty((ConversionHelper.ToString(beleg.UserProperties["USER_TicketID"].Value))))
                    ticketid = ConversionHelper.ToString(beleg.UserProperties["USER_TicketID"]?.Value);

                var project = string.Empty;
                if (beleg.UserProperties.Any(b => b.Name == "USER_Projekt") &&
                    !string.IsNullOrEmpty((ConversionHelper.ToString(beleg.UserProperties["USER_Projekt"].Value))))
                    project = ConversionHelper.ToString(beleg.UserProperties["USER_Projekt"]?.Value);

                // The project value is wrapped in square brackets, so an empty or missing project
                // leaves "[]".
                text = text.Replace("[User_Projekt]", "[" + project + "]");

            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei ReplaceEmailPlatzhalter: " + ex.Message);
                throw ex;
            }
           

            return text;
        }

        /// <summary>
        /// Looks up the country text in the groups table under client 0, reading without waiting
        /// for locks. The first matching value or the type's default is returned.
        /// </summary>
        private static string GetBezeichnungLand(string land, Renlarex.OfficeLine.Engine.Mandant man)
        {
            var sql = @"Select Bezeichnung From ELBELORGruppen with(readuncommitted) where Gruppe = @Gruppe and Mandant = 0 ";
            return man.MainDevice.QueryFirstOrDefault<string>(sql, new { Gruppe = land });
        }

        /// <summary>
        /// The rules are checked in order, and the first match wins. A document type starting with
        /// "VS" whose report contains "Lieferschein" gives "Lieferschein". Any report containing
        /// "Colli" gives "Packzettel". An initial Bestellung type starting with "EB" with a balance
        /// statistic of zero uses the type's own text. Everything else uses its report name. All
        /// checks on the report name are case-sensitive.
        /// </summary>
        public static string GetBelegartBezeichnungReport(Beleg beleg, string bericht)
        {
            string belegart = ConversionHelper.ToString(beleg.Belegart);
            if (beleg.Belegart.Kennzeichen.StartsWith("VS") && bericht.Contains("Lieferschein"))
                belegart = "Lieferschein";
            else
            {
                if (bericht.Contains("Colli"))
                    belegart = "Packzettel";
                else
                {
                    if (beleg.Erfassungsart == Erfassungsart.Bestellung && beleg.Belegart.Kennzeichen.StartsWith("EB")
                        && beleg.Belegart.GleichgewichtsStatistik == 0 && beleg.Belegart.Initialbeleg)
                        belegart = ConversionHelper.ToString(beleg.Belegart);
                    else
                        belegart = ConversionHelper.ToString(beleg.Belegart.BezeichnungReport);
                }
            }

            return belegart;
        }
    }
}
