/*
 * Builds the mail item for sending a printed ERW document by e-mail, and derives the temporary
 * file path for the attachment. GetEmailVersandItem runs the mail path in a fixed order. First
 * GetEmailFlags works out the address number, contact id and contact-assignment type from the
 * purchase or sales document and its document type. Then GetEmailContacts fills the sender and
 * recipients from configuration and address data, and GetEmailText picks the mail text by user and
 * language and fills subject, body and attachments. Helper errors are logged and rethrown, and the
 * entry method turns them into an error entry while still returning the item.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Entities;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Print;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace belnetor.Sage100.Wawi.ErwDruck.Helper
{
    /// <summary>
    /// Hilfsklasse für ERW-Druck-E-Mail-Versand
    /// </summary>
    public static class ErwDruckEmailHelper
    {
        /// <summary>Erstellt das E-Mail-Versanditem bei Ad-Hoc Druck</summary>
        public static MailVersandItem GetEmailVersandItem(Mandant mandant, ErwDruckBelege druckBeleg, string betreff, List<string> emailanhang, bool useCommunicationPackage, ref ApplicationStateInfo errors)
        {  
            // The item is created before the try, so the caller gets an instance even after a
            // failure, filled only with what was set before the error.
            MailVersandItem item = new MailVersandItem();            

            try
            {
                // Out values for GetEmailFlags; they start at zero and the default type, and zero
                // means "not found yet" there, e.g. an address of 0 triggers the account lookup.
                Ansprechpartnerzuordnung typAnsprechpartner = default(Ansprechpartnerzuordnung);
                int adresse = 0;
                int ansprechpartner = 0;

                item.ErstelltDatum = DateTime.Now;
                // The report name of the first print document serves as the variant; in
                // GetEmailFlags it decides whether the delivery ("Liefer") contact rules apply.
                // With no print documents, FirstOrDefault yields null and this access throws into
                // the catch below.
                string variante = druckBeleg.DruckProzess.Drueckbelege.FirstOrDefault().BerichtName;
                // Arguments are passed crosswise: GetEmailFlags declares adresse before
                // ansprechpartner, so the local named ansprechpartner receives the address number
                // and adresse receives the contact id. The two calls below declare the same
                // crosswise order, so inside them each parameter holds the value its name says.
                GetEmailFlags(mandant, druckBeleg, ref ansprechpartner, ref adresse, ref typAnsprechpartner, variante);
                // Contacts are resolved before the text; both use the values from GetEmailFlags,
                // and useCommunicationPackage only affects this step.
                GetEmailContacts(mandant, druckBeleg, item, ansprechpartner, adresse, typAnsprechpartner, useCommunicationPackage);
                // betreff is only the fallback subject, used when the configured templates yield
                // none.
                GetEmailText(mandant, druckBeleg, item, ansprechpartner, adresse, typAnsprechpartner, betreff, emailanhang);

                return item;
            }
            catch (Exception ex)
            {
                // Every failure, including those rethrown by the helpers, ends here: it is traced
                // and added to errors with code 25020 instead of reaching the caller.
                TraceLog.LogError("Fehler bei GetEmailVersandItem: " + ex.Message);
                errors.Add(new ApplicationStateInfoItem(25020, "Fehler bei GetEmailVersandItem: " + ex.Message, "E-Mail-Helper", ApplicationStateSeverity.Error));
            }

            // Reached only after an exception; the item then holds what was set before the
            // failure, e.g. recipients but no body if GetEmailText failed.
            return item;
        }

        /// <summary>
        /// Builds the full attachment path in the temp folder, substituting the access caption
        /// placeholder, and stores it on druckBeleg.FullDateinameFormatted besides returning it.
        /// </summary>
        public static string ReplaceFilenamePlatzhalterAccessCaption(ErwDruckBelege druckBeleg)
        {
            try
            {
                string filename = druckBeleg.DateinameFormatted;
                string tempfile = Path.GetTempPath();

                // Appends a backslash only when the temp path lacks one, so the file name is not
                // glued onto the folder name.
                if (tempfile.Right(1) != "\\") { tempfile += "\\"; }

                // The caption is substituted only when a named parameter "$AccessCaption" exists;
                // otherwise a placeholder stays literally in the name, and an empty name stays
                // empty, giving a path that is just the folder plus "." and the format.
                if ((string.IsNullOrWhiteSpace(filename) || filename.Contains("[$AccessCaption]")) && druckBeleg.NamedParameters.Any(p => p.Name == "$AccessCaption"))
                {
                    // The null-conditional call is needed because filename can be null when this
                    // branch was entered via the empty-name condition.
                    filename = filename?.Replace("[$AccessCaption]", druckBeleg.NamedParameters.TryGetItem("$AccessCaption").Value);

                    // An empty name after replacement falls back to the caption value itself.
                    if (string.IsNullOrWhiteSpace(filename)) { filename = druckBeleg.NamedParameters.TryGetItem("$AccessCaption").Value; }
                }

                // Example: temp folder "C:\Tmp\", name "Rechnung_[$AccessCaption]", caption "4711"
                // and format "pdf" give "C:\Tmp\Rechnung_4711.pdf".
                tempfile = tempfile + filename + "." + druckBeleg.ErwDruckDataConfig.EmailDateiformat;
                druckBeleg.FullDateinameFormatted = tempfile;

                return tempfile;
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei ReplaceFilenamePlatzhalterAccessCaption: " + ex.Message);
                // Errors are traced and passed on to the caller.
                throw ex;
            }
        }

        /// <summary>Ermittelt den Text für den Mail-Versandbericht</summary>
        private static void GetEmailText(Mandant mandant, ErwDruckBelege druckBeleg, MailVersandItem mailVersandItem, int adresse, int ansprechpartner, Ansprechpartnerzuordnung ansprechpartnerTyp, string betreff, List<string> emailanhang)
        {
            try
            {
                string AnredeUser = string.Empty;
                string html = string.Empty;
                string signatur = string.Empty;
                string sprache = string.Empty;
                string mailSubject = string.Empty;
                string benutzer = string.Empty;
                // Account-level subject; for sales documents it is read for the A0 recipient
                // account, and a non-empty result replaces the template subject.
                string Abfrage = "SELECT USER_EmailBetreff FROM ELBELORKontokorrent where Mandant = @Mandant and  Kto = @Kto";
                // Receives the USER_EmailBetreff value from the query and is used only as subject.
                string KundenEmail = string.Empty;


                // Language and user select the template; the user is the configured
                // EmailBenutzerEmailText when set, else the document's editor. For any other
                // capture type both stay empty.
                if (druckBeleg.Erfassungsart == Erfassungsart.Einkauf)
                {
                    var ekBeleg = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, druckBeleg.BelID);
                    sprache = ekBeleg.SpracheValue;
                    benutzer = string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.EmailBenutzerEmailText) ? ekBeleg.BearbeiterValue : druckBeleg.ErwDruckDataConfig.EmailBenutzerEmailText;
                }
                else if (druckBeleg.Erfassungsart == Erfassungsart.Verkauf)
                {
                    var vkBeleg = mandant.MainDevice.Entities.VKBelege.GetItem(druckBeleg.BelID, mandant.Id);
                    sprache = vkBeleg.SpracheValue;
                    benutzer = string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.EmailBenutzerEmailText) ? vkBeleg.BearbeiterValue : druckBeleg.ErwDruckDataConfig.EmailBenutzerEmailText;
                    KundenEmail = mandant.MainDevice.QueryFirstOrDefault<string>(Abfrage,new { Mandant = mandant.Id, Kto = vkBeleg.A0EmpfaengerValue });
                }

                // The template for the resolved user is tried first, then the one stored for user
                // "*", both for the document language and the assignment type from GetEmailFlags.
                EmailTexteItem textItem = mandant.MainDevice.Entities.EmailTexte.GetItem(benutzer, sprache, (int)ansprechpartnerTyp, mandant.Id) ?? mandant.MainDevice.Entities.EmailTexte.GetItem("*", sprache, (int)ansprechpartnerTyp, mandant.Id);

                // Without any template the method returns before setting subject, body or
                // attachments, so none of emailanhang is attached either.
                if (textItem == null)
                    return;

                if (!string.IsNullOrWhiteSpace(textItem.EMailBetreff)) { mailSubject = textItem.EMailBetreff; }
                // Subject precedence: template subject, overridden by the account subject; the
                // passed betreff is used only when the result is still empty after placeholder
                // replacement.
                if (!string.IsNullOrWhiteSpace(KundenEmail)) { mailSubject = KundenEmail; }

                AnredeUser = textItem.EMailAnspracheValue;

                // HTML text and HTML signature take priority over the plain variants when present.
                if (!string.IsNullOrWhiteSpace(textItem.EMailTextHTMLValue))
                    html = textItem.EMailTextHTMLValue;
                else
                    html = textItem.EMailTextValue;

                if (!string.IsNullOrWhiteSpace(textItem.EMailSignaturHTMLValue))
                    signatur = textItem.EMailSignaturHTMLValue;
                else
                    signatur = textItem.EMailSignaturValue;

                // If the document cannot be loaded, the replacement returns an empty string for
                // all three parts, so the subject falls back to betreff and the body is only the
                // separator.
                mailSubject = ReplaceEmailPlatzhalter(mandant, druckBeleg, mailSubject, ansprechpartner, AnredeUser);
                html = ReplaceEmailPlatzhalter(mandant, druckBeleg, html, ansprechpartner, AnredeUser);
                signatur = ReplaceEmailPlatzhalter(mandant, druckBeleg, signatur, ansprechpartner, AnredeUser);

                if (string.IsNullOrWhiteSpace(mailSubject))
                    mailSubject = betreff;

                mailVersandItem.MailSubject = mailSubject;
                // Text and signature are joined with a blank line, whether they are HTML or plain
                // text.
                mailVersandItem.MailBody = html + "\n\n" + signatur;
                // Each attachment path is appended with a trailing semicolon, so "a.pdf" and
                // "b.pdf" add "a.pdf;b.pdf;" to any existing MailAtt value.
                emailanhang.ForEach(p => mailVersandItem.MailAtt += p + ";");

            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei GetEmailText: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>Ermittelt die E-Mail-Kontakte</summary>
        private static void GetEmailContacts(Mandant mandant, ErwDruckBelege druckBeleg, MailVersandItem mailVersandItem, int adresse, int ansprechpartner, Ansprechpartnerzuordnung ansprechpartnerTyp, bool useCommunicationPackage)
        {
            try
            {
                // Separator appended to addresses from address, contact and template data; one
                // trailing separator is stripped at the end.
                string mailEnd = ";";
                string benutzer = string.Empty;
                string sprache = string.Empty;
                // Set when the configuration supplies To or CC, globally or for the current user;
                // it blocks every automatic recipient source below. A configured BCC alone does
                // not set it.
                bool customMail = false;

                #region "Absender"
                // An existing sender is kept; the configured sender is only used when MailFrom is
                // empty.
                if (string.IsNullOrWhiteSpace(mailVersandItem.MailFrom))
                    if (!string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.EmailAbsender))
                        mailVersandItem.MailFrom = druckBeleg.ErwDruckDataConfig.EmailAbsender;
                #endregion

                #region "Empfänger"
                // A global configured recipient first clears CC and BCC, so only the configured CC
                // and BCC below can refill them.
                if (!string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.EmailAdresseEmpfaenger))
                {
                    mailVersandItem.MailToCc = string.Empty;
                    mailVersandItem.MailToBcc = string.Empty;
                    mailVersandItem.MailTo = druckBeleg.ErwDruckDataConfig.EmailAdresseEmpfaenger;
                    customMail = true;
                }
                // A recipient configured for druckBeleg.Benutzer overrides the global one and,
                // unlike it, gets the separator appended.
                if (druckBeleg.ErwDruckDataConfig.UserConfig.Any(b => b.Benutzer == druckBeleg.Benutzer))
                    if (!string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.UserConfig.FirstOrDefault(b => b.Benutzer == druckBeleg.Benutzer).EmailAdresseEmpfaenger))
                    {
                        mailVersandItem.MailTo = druckBeleg.ErwDruckDataConfig.UserConfig.FirstOrDefault(b => b.Benutzer == druckBeleg.Benutzer).EmailAdresseEmpfaenger + mailEnd;
                        customMail = true;
                    }
                if (!string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.EmailAdresseCC))
                {
                    mailVersandItem.MailToCc = druckBeleg.ErwDruckDataConfig.EmailAdresseCC;
                    customMail = true;
                }
                // A configured BCC only fills the field and leaves customMail unchanged.
                if (!string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.EmailAdresseBcc))
                {
                    mailVersandItem.MailToBcc = druckBeleg.ErwDruckDataConfig.EmailAdresseBcc;
                }
                #endregion

                #region "Benutzer- und Spracheinstellungen"
                // Same user and language resolution as in GetEmailText, needed here for the
                // template lookup under useCommunicationPackage.
                if (druckBeleg.Erfassungsart == Erfassungsart.Einkauf)
                {
                    var ekBeleg = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, druckBeleg.BelID);
                    sprache = ekBeleg.SpracheValue;
                    benutzer = string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.EmailBenutzerEmailText) ? ekBeleg.BearbeiterValue : druckBeleg.ErwDruckDataConfig.EmailBenutzerEmailText;
                }
                else if (druckBeleg.Erfassungsart == Erfassungsart.Verkauf)
                {
                    var vkBeleg = mandant.MainDevice.Entities.VKBelege.GetItem(druckBeleg.BelID, mandant.Id);
                    sprache = vkBeleg.SpracheValue;
                    benutzer = string.IsNullOrWhiteSpace(druckBeleg.ErwDruckDataConfig.EmailBenutzerEmailText) ? vkBeleg.BearbeiterValue : druckBeleg.ErwDruckDataConfig.EmailBenutzerEmailText;
                }
                #endregion

                // A missing address aborts contact resolution with an exception that ends in
                // GetEmailVersandItem's error handling.
                AdressenItem adrItem = mandant.MainDevice.Entities.Adressen.GetItem(adresse, mandant.Id) ?? throw new ArgumentNullException("AdressItem"); 
                // The sources below run in a fixed order, and each one replaces a field rather
                // than adding to it, so the last matching source wins. The order is standard flags
                // with the address e-mail, contact assignments, explicit addresses per document
                // type, the contact's own e-mail for To, and finally the communication package
                // template.
                AdressenBelegartenKommunikationItem kommItem = mandant.MainDevice.Entities.AdressenBelegartenKommunikation.GetItem(adresse, (int)ansprechpartnerTyp, mandant.Id);

                if (kommItem != null)
                {
                    if (kommItem.StandardEMailAn && !customMail)
                        if (!string.IsNullOrWhiteSpace(adrItem.EMailValue))
                            mailVersandItem.MailTo = adrItem.EMailValue + mailEnd;
                    if (kommItem.StandardEMailCc && !customMail)
                        if (!string.IsNullOrWhiteSpace(adrItem.EMailValue))
                            mailVersandItem.MailToCc = adrItem.EMailValue + mailEnd;
                    if (kommItem.StandardEMailBcc && !customMail)
                        if (!string.IsNullOrWhiteSpace(adrItem.EMailValue))
                            mailVersandItem.MailToBcc = adrItem.EMailValue + mailEnd;
                }

                // Contact assignments for this address and type with a contact id above zero; when
                // several match, the last one in the list decides each field.
                var emailZuordnungItem = mandant.MainDevice.Entities.AdressenBelegartenEMailZuordnung.GetList(mandant.Id).Where(p => p.Adresse == adresse && p.TypBelegart == (int)ansprechpartnerTyp && p.Ansprechpartner > 0).ToList();

                if (emailZuordnungItem != null && emailZuordnungItem.Count > 0)
                {
                    foreach (var zuordnung in emailZuordnungItem)
                    {
                        var ansItem = mandant.MainDevice.Entities.Ansprechpartner.GetItem(zuordnung.Ansprechpartner, mandant.Id);

                        if (zuordnung.EMailAn && !customMail)
                            if (!string.IsNullOrWhiteSpace(ansItem.EMailValue))
                                mailVersandItem.MailTo = ansItem.EMailValue + mailEnd;
                        if (zuordnung.EMailCc && !customMail)
                            if (!string.IsNullOrWhiteSpace(ansItem.EMailValue))
                                mailVersandItem.MailToCc = ansItem.EMailValue + mailEnd;
                        if (zuordnung.EMailBcc && !customMail)
                            if (!string.IsNullOrWhiteSpace(ansItem.EMailValue))
                                mailVersandItem.MailToBcc = ansItem.EMailValue + mailEnd;
                    }
                }

                // A second read of the same communication record; its explicit To, CC and BCC
                // addresses override the flag-based and assignment values above.
                AdressenBelegartenKommunikationItem kommItem2 = mandant.MainDevice.Entities.AdressenBelegartenKommunikation.GetItem(adresse, (int)ansprechpartnerTyp, mandant.Id);

                if (kommItem2 != null)
                {
                    if (!string.IsNullOrWhiteSpace(kommItem2.EMailAnValue) && !customMail)
                        mailVersandItem.MailTo = kommItem2.EMailAnValue + mailEnd;
                    if (!string.IsNullOrWhiteSpace(kommItem2.EMailCcValue) && !customMail)
                        mailVersandItem.MailToCc = kommItem2.EMailCcValue + mailEnd;
                    if (!string.IsNullOrWhiteSpace(kommItem2.EMailBccValue) && !customMail)
                        mailVersandItem.MailToBcc = kommItem2.EMailBccValue + mailEnd;
                }

                // The contact found in GetEmailFlags replaces To with its own e-mail when it has
                // one.
                AnsprechpartnerItem ansprechpartnerItem = mandant.MainDevice.Entities.Ansprechpartner.GetItem(ansprechpartner, mandant.Id);
                if (ansprechpartnerItem != null)
                {
                    if (!string.IsNullOrWhiteSpace(ansprechpartnerItem.EMailValue) && !customMail)
                        mailVersandItem.MailTo = ansprechpartnerItem.EMailValue + mailEnd;
                }

                // Only with the communication package do the template's To, CC and BCC take part,
                // and then they override all earlier sources.
                if (useCommunicationPackage)
                {
                    var emailTexteItem = mandant.MainDevice.Entities.EmailTexte.GetItem(benutzer, sprache, (int)ansprechpartnerTyp, mandant.Id) ?? mandant.MainDevice.Entities.EmailTexte.GetItem("*", sprache, (int)ansprechpartnerTyp, mandant.Id);

                    if (emailTexteItem != null)
                    {
                        if (!string.IsNullOrWhiteSpace(emailTexteItem.EMailAnValue) && !customMail)
                            mailVersandItem.MailTo = emailTexteItem.EMailAnValue + mailEnd;
                        if (!string.IsNullOrWhiteSpace(emailTexteItem.EMailCcValue) && !customMail)
                            mailVersandItem.MailToCc = emailTexteItem.EMailCcValue + mailEnd;
                        if (!string.IsNullOrWhiteSpace(emailTexteItem.EMailBccValue) && !customMail)
                            mailVersandItem.MailToBcc = emailTexteItem.EMailBccValue + mailEnd;
                    }
                }

                // Last resort: the address e-mail, used when To is still empty and nothing was
                // configured.
                if (string.IsNullOrWhiteSpace(mailVersandItem.MailTo) && !customMail)
                    if (!string.IsNullOrWhiteSpace(adrItem.EMailValue))
                        mailVersandItem.MailTo = adrItem.EMailValue + mailEnd;

                // Removes one trailing separator, e.g. "a;b;" becomes "a;b". A value of just ";"
                // stays, because its length does not exceed the separator's.
                if ((ConversionHelper.ToString(mailVersandItem.MailTo).Length > mailEnd.Length) && mailVersandItem.MailTo.Right(mailEnd.Length) == mailEnd)
                {
                    mailVersandItem.MailTo = mailVersandItem.MailTo.Left(mailVersandItem.MailTo.Length - mailEnd.Length);
                }

                // CC and BCC are trimmed the same way, but only when not empty.
                if (!string.IsNullOrWhiteSpace(mailVersandItem.MailToCc) && (ConversionHelper.ToString(mailVersandItem.MailToCc).Length > mailEnd.Length) && mailVersandItem.MailToCc.Right(mailEnd.Length) == mailEnd)
                {
                    mailVersandItem.MailToCc = mailVersandItem.MailToCc.Left(mailVersandItem.MailToCc.Length - mailEnd.Length);
                }

                if (!string.IsNullOrWhiteSpace(mailVersandItem.MailToBcc) && (ConversionHelper.ToString(mailVersandItem.MailToBcc).Length > mailEnd.Length) && mailVersandItem.MailToBcc.Right(mailEnd.Length) == mailEnd)
                {
                    mailVersandItem.MailToBcc = mailVersandItem.MailToBcc.Left(mailVersandItem.MailToBcc.Length - mailEnd.Length);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei GetEmailContacts: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>Ermittelt die Versandflags</summary>
        private static void GetEmailFlags(Mandant mandant, ErwDruckBelege druckBeleg, ref int adresse, ref int ansprechpartner, ref Ansprechpartnerzuordnung ansprechpartnerTyp, string variante = "")
        {
            try
            {

                // Purchase: the document type decides the contact; the address is set here only
                // from A1, and all other cases use the account fallback below.
                if (druckBeleg.Erfassungsart == Erfassungsart.Einkauf)
                {
                    EKBelegeItem ekItem = mandant.MainDevice.Entities.EKBelege.GetItem(mandant.Id, druckBeleg.BelID);
                    EKBelegartenItem ekBelItem = mandant.MainDevice.Entities.EKBelegarten.GetItem(ekItem.BelegkennzeichenValue);

                    // Type codes starting with "EP", or types with Gleichgewichtsstatistik 1, use
                    // the A0 contact.
                    if (ekBelItem.Kennzeichen.Left(2) == "EP" || ekBelItem.GleichgewichtsstatistikValue == 1)
                    {
                        ansprechpartner = ekItem.A0AnsprechpartnerIDValue;
                    }
                    else if (ekBelItem.Lagerbuchung && ekBelItem.MitFibuUebergabe == false)
                    {
                        // Stock-posting types without FiBu transfer use the A1 contact; the A1
                        // address is taken only when that contact is 0.
                        ansprechpartner = ekItem.A1AnsprechpartnerIDValue;
                        if (ansprechpartner == 0 && ekItem.A1AdressNrValue > 0)
                            adresse = ekItem.A1AdressNrValue;
                    }
                    else if (ekBelItem.MitFibuUebergabe == false && Belegarten.BelegartenList(mandant, Erfassungsart.Einkauf, "Kennzeichen LIKE 'ER%' AND Gleichgewichtsstatistik = 0 AND MitFibuUebergabe = 0", false, false, "").Contains(ekBelItem.Kennzeichen))
                    {
                        // Other non-FiBu types whose code appears in the list from the "ER%"
                        // filter use the invoice contact.
                        ansprechpartner = ekItem.RechnungAnsprechpartnerIDValue;
                    }

                    ansprechpartnerTyp = BelegFunctions.AnsprechpartnerTyp(mandant, druckBeleg.Erfassungsart, ekBelItem.Kennzeichen);

                    // Fallback address: the address of the A0 recipient account.
                    if (adresse == 0)
                        adresse = mandant.MainDevice.Entities.Kontokorrent.GetItem(ekItem.A0EmpfaengerValue, mandant.Id).AdresseValue;
                }

                if (druckBeleg.Erfassungsart == Erfassungsart.Verkauf)
                {
                    VKBelegeItem vkItem = mandant.MainDevice.Entities.VKBelege.GetItem(druckBeleg.BelID, mandant.Id);
                    VKBelegartenItem vkBelItem = mandant.MainDevice.Entities.VKBelegarten.GetItem(vkItem.BelegkennzeichenValue);

                    // Sales: pre-sales types, "VR" codes or Gleichgewichtsstatistik 1 use the A0
                    // contact and the A0 address.
                    if ((Belegarten.IstVorverkaufsbeleg(vkBelItem.Kennzeichen, Erfassungsart.Verkauf) || vkBelItem.Kennzeichen.Left(2) == "VR") || vkBelItem.GleichgewichtsstatistikValue == 1)
                    {
                        ansprechpartner = vkItem.A0AnsprechpartnerIDValue;
                        adresse = vkItem.A0AdressNrValue;
                    }
                    else if ((vkBelItem.Lagerbuchung && vkBelItem.MitFibuUebergabe == false) || variante.Contains("Liefer"))
                    {
                        // Stock-posting non-FiBu types, or a report variant containing "Liefer",
                        // use the A1 contact.
                        ansprechpartner = vkItem.A1AnsprechpartnerIDValue;
                        adresse = vkItem.A0AdressNrValue;
                        // A1 replaces the A0 address when A1 is set and either there is no contact
                        // or A1 differs from A0. For example, A0 100 with A1 200 gives 200, A0 100
                        // with A1 100 stays 100, and A1 0 always keeps A0.
                        if (((ansprechpartner == 0) && vkItem.A1AdressNrValue > 0) || ((vkItem.A1AdressNrValue > 0) && (vkItem.A1AdressNrValue != vkItem.A0AdressNrValue)))
                            adresse = vkItem.A1AdressNrValue;
                    }
                    else if (vkBelItem.MitFibuUebergabe == false && Belegarten.BelegartenList(mandant, Erfassungsart.Verkauf, "Kennzeichen LIKE 'VF%' AND Gleichgewichtsstatistik = 0 AND MitFibuUebergabe = 0", false, false, "").Contains(vkBelItem.Kennzeichen))
                    {
                        // Non-FiBu types from the "VF%" list use the invoice contact and the
                        // address of the invoice recipient account.
                        ansprechpartner = vkItem.RechnungAnsprechpartnerIDValue;
                        adresse = mandant.MainDevice.Entities.Kontokorrent.GetItem(vkItem.RechnungsempfaengerValue, mandant.Id).AdresseValue;
                    }
                    else
                    {
                        // Every other sales type uses the A0 address and no contact, leaving the
                        // assignment lookup at the end to find one.
                        adresse = vkItem.A0AdressNrValue;
                    }

                    ansprechpartnerTyp = BelegFunctions.AnsprechpartnerTyp(mandant, druckBeleg.Erfassungsart, vkBelItem.Kennzeichen);

                    // A delivery variant forces the standard contact type, whatever the document
                    // type; the Erfassungsart check repeats the enclosing condition.
                    if (druckBeleg.Erfassungsart == Erfassungsart.Verkauf && variante.Contains("Liefer"))
                        ansprechpartnerTyp = Ansprechpartnerzuordnung.Standardansprechpartner;

                    // Same account fallback as for purchase when no address was found.
                    if (adresse == 0)
                        adresse = mandant.MainDevice.Entities.Kontokorrent.GetItem(vkItem.A0EmpfaengerValue, mandant.Id).AdresseValue;
                }

                // Without a contact from the document, the contact assigned to the address for
                // this type is used, if any; otherwise it stays 0. For other capture types both
                // values stay as passed in, and this lookup still runs with them.
                if (ansprechpartner == 0)
                {
                    AnsprechpartnerZuordnungItem ansZuordnung = mandant.MainDevice.Entities.AnsprechpartnerZuordnung.GetItem(adresse, (int)ansprechpartnerTyp, mandant.Id);

                    if (ansZuordnung != null)
                        ansprechpartner = ansZuordnung.AnsprechpartnerValue;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei GetEmailFlags: " + ex.Message);
                throw ex;
            }

        }

        /// <summary>
        /// Loads the document through AbfBelegDataProvider and delegates; when the document is not
        /// found it returns an empty string, not the input text.
        /// </summary>
        private static string ReplaceEmailPlatzhalter(Mandant mandant, ErwDruckBelege druckBeleg, string text, int ansprechpartner, string anrede)
        {
            try
            {
                string mailvariante = string.Empty;
                AbfBelegDataProvider dataProvider = new AbfBelegDataProvider();
                var beleg = dataProvider.GetBeleg(mandant, druckBeleg.Erfassungsart, druckBeleg.BelID, false);

                if (beleg == null)
                    return mailvariante;

                // The same first-report variant as in GetEmailVersandItem is passed as the report
                // name for the placeholders.
                string variante = druckBeleg.DruckProzess.Drueckbelege.FirstOrDefault().BerichtName;

                mailvariante = ReplaceEmailPlatzhalter(mandant, beleg, text, ansprechpartner, anrede, variante);

                return mailvariante;
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei ReplaceEmailPlatzhalter: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Replaces placeholders in one text: the general ones through
        /// ErwDruckHelper.ReplacePlatzhalterEmail, then "[Briefanrede]" and "[Ansprechpartner]".
        /// </summary>
        private static string ReplaceEmailPlatzhalter(Mandant mandant, Beleg beleg, string text, int ansprechpartner, string anrede, string bericht)
        {
            try
            {
                // Null, empty or whitespace text comes back unchanged.
                if (string.IsNullOrWhiteSpace(text)) return text;

                text = ErwDruckHelper.ReplacePlatzhalterEmail(mandant, beleg, text, bericht);

                // If anrede is null, String.Replace removes the tag instead of inserting text.
                text = text.Replace("[Briefanrede]", anrede);

                // "[Ansprechpartner]" is replaced only when a contact id is set and found;
                // otherwise the tag stays in the text.
                if (ansprechpartner != 0)
                {
                    AnsprechpartnerItem ap = mandant.MainDevice.Entities.Ansprechpartner.GetItem(ansprechpartner, mandant.Id);

                    if (ap != null)
                        text = text.Replace("[Ansprechpartner]", ap.AnsprechpartnerValue);
                }

                return text;
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei ReplaceEmailPlatzhalter: " + ex.Message);
                throw ex;
            }
        }
    }
}
