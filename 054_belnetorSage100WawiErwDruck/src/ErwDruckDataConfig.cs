/*
 * Holds one rule row of abaErwDrucksteuerung with its print, export and e-mail settings, and loads
 * rules from that table. ErwDruckDataConfigData.Get(mandant, beleg) finds every rule whose filter
 * columns fit the Beleg, most specific first, and GetFirstOrDefault takes the top one. Each loaded
 * rule gets its document and user rows from abaErwDrucksteuerungDokumente and
 * abaErwDrucksteuerungBenutzer, keyed by the rule's ID as GrundlagenID. Get(mandant, grundlagenId)
 * loads one rule by its ID in the same way.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Linq;
using Renlarex.Core.Data;
using belnetor.Sage100.Integration;

namespace belnetor.Sage100.Wawi.ErwDruck
{
    /// <summary>
    /// Erweiterter Druck Beleg abfangen
    /// </summary>
    public class ErwDruckDataConfig
    {
        /// <summary>
        /// ID; primary key
        /// </summary>
        public int ID { get; set; }

        /// <summary>
        /// Bezeichnung zur Identifikation 
        /// </summary>
        public string Bezeichnung { get; set; }

        /// <summary>
        /// Mandant
        /// </summary>
        public short Mandant { get; set; }

        /// <summary>
        /// Erfassungskategorie EK/VK/FA
        /// </summary>
        public Erfassungsart Erfassungsart { get; set; }

        /// <summary>
        /// (Sammel-) Belegkennzeichen
        /// </summary>
        public string Belegkennzeichen { get; set; }

        /// <summary>
        /// Kontogruppe
        /// </summary>
        public string KtoGruppe { get; set; }
        
        /// <summary>
        /// Konto
        /// </summary>
        public string Kto { get; set; }

        /// <summary>
        /// Rechnungsempfänger
        /// </summary>
        public string KtoRechnungsempfaenger { get; set; }

        /// <summary>
        /// Versandart
        /// </summary>
        public string Versandart { get; set; }

        /// <summary>
        /// Ursprungs-Druckprozess
        /// </summary>
        public int? DruckprozessTAN { get; set; }

        /// <summary>
        /// Ursprungs-Druckbeleg
        /// </summary>
        public string Report { get; set; }

        /// <summary>
        /// Druckprozess-Ziel
        /// </summary>
        public int? DruckprozessTANZiel { get; set; }

        /// <summary>
        /// Druckbeleg-Ziel
        /// </summary>
        public string ReportZiel { get; set; }

        /// <summary>
        /// Anzahl Kopien
        /// </summary>
        public short AnzahlKopien { get; set; }

        /// <summary>
        /// Anzahl Originale
        /// </summary>
        public short AnzahlOriginale { get; set; }

        /// <summary>
        /// Druckername
        /// </summary>
        public string Drucker { get; set; }

        /// <summary>
        /// Dateiformat
        /// </summary>
        public string ExportDateiformat { get; set; }

        /// <summary>
        /// Dateiname
        /// </summary>
        public string ExportDateiname { get; set; }

        /// <summary>
        /// Exportpfad
        /// </summary>
        public string ExportPfad { get; set; }

        /// <summary>
        /// Benutzer-eMail-Text
        /// </summary>
        public string EmailBenutzerEmailText { get; set; }

        /// <summary>
        /// Dateiformat
        /// </summary>
        public string EmailDateiformat { get; set; }

        /// <summary>
        /// Dateiname
        /// </summary>
        public string EmailDateiname { get; set; }

        /// <summary>
        /// Absender
        /// </summary>
        public string EmailAbsender { get; set; }

        /// <summary>
        /// Empfänger Adresse
        /// </summary>
        public string EmailAdresseEmpfaenger { get; set; }

        /// <summary>
        /// Empfänger CC-Adresse(n)
        /// </summary>
        public string EmailAdresseCC { get; set; }

        /// <summary>
        /// Empfänger BCC-Adresse(n)
        /// </summary>
        public string EmailAdresseBcc { get; set; }

        /// <summary>
        /// SMTP-Server
        /// </summary>
        public string EmailSmtpServer { get; set; }

        /// <summary>
        /// SMTP-Port
        /// </summary>
        public int? EmailSmtpPort { get; set; }

        /// <summary>
        /// SMTP-Skip-Cert-Validation
        /// </summary>
        public short EmailSmtpSkipCertValidation { get; set; }

        /// <summary>
        /// SMTP over TLS
        /// </summary>
        public short EmailSmtpOverTLS { get; set; }

        /// <summary>
        /// SMTP Verschlüsselungsprotokoll
        /// </summary>
        public string EmailVerschluesselungsprotokoll { get; set; }

        /// <summary>
        /// SMTP-Benutzer
        /// </summary>
        public string EmailSmtpUser { get; set; }

        /// <summary>
        /// SMTP-Paswort
        /// </summary>
        public string EmailSmtpPasswort { get; set; }

        /// <summary>
        /// Maximale Grösse
        /// </summary>
        public decimal? EmailMaxGroesse { get; set; }

        /// <summary>
        /// EMail Beleg-Einzelversand
        /// </summary>
        public bool? EmailBelegEinzelversand { get; set; }

        /// <summary>
        /// Sprache
        /// </summary>
        public string Sprache { get; set; }

        /// <summary>
        /// Rechnungskreis
        /// </summary>
        public string Rechnungskreis { get; set; }

        /// <summary>
        /// ErwDruckBeschreibung
        /// </summary>
        public string Beschreibung { get; set; }

        /// <summary>
        /// ErwDruckDocumentConfig
        /// </summary>
        [SqlIgnoreProperty]
        public IEnumerable<ErwDruckDataDocumentConfig> DocumentConfig { get; set; }

        /// <summary>
        /// ErwDruckUserConfig
        /// </summary>
        [SqlIgnoreProperty]
        public IEnumerable<ErwDruckDataUserConfig> UserConfig { get; set; }
    }

    /// <summary>
    /// Every query here reads with readuncommitted, so it can see rows that other sessions have not
    /// yet committed.
    /// </summary>
    public static class ErwDruckDataConfigData
    {
        /// <summary>
        /// Returns every rule of this Mandant and Erfassungsart whose filters fit the Beleg, most
        /// specific first, with DocumentConfig and UserConfig filled in for each rule.
        /// </summary>
        public static IEnumerable<ErwDruckDataConfig> Get(Mandant mandant, DruckAbfBeleg beleg)
        {
            //Rechnungskreis aus Kontokorrent bestimmen wenn nicht auf Beleg gesetzt
            string rechnungsempfaenger = beleg.Rechnungskreis;
            // The Rechnungskreis on the Beleg takes precedence. Only when it is null is the one
            // stored on the Kontokorrent account beleg.Kto used, and if that account is not found
            // the value stays null.
            if (rechnungsempfaenger == null)
            {
                var kontorItem = mandant.MainDevice.Entities.Kontokorrent.GetItem(beleg.Kto, mandant.Id);
                if (kontorItem != null)
                    rechnungsempfaenger = kontorItem.RechnungskreisValue;
            }

            //Sortierung der Regeln
            var sql = "select * from abaErwDrucksteuerung with (readuncommitted) " +
                      "where Mandant = @Mandant " +
                      "and Erfassungsart = @Erfassungsart " +
                      " and isnull(Belegkennzeichen, @kennzeichen) = @kennzeichen " +
                      "and isnull(KtoGruppe, @KtoGruppe) = @KtoGruppe " +
                      " and isnull(Kto, @Kto) = @Kto " +
                      "and isnull(KtoRechnungsempfaenger, isnull(@KtoRechnungsempfaenger, '')) = isnull(@KtoRechnungsempfaenger, '') " +
                      "and isnull(Versandart, isnull(@Versandart, '')) = isnull(@Versandart, '') " +
                      " and isnull(Rechnungskreis, isnull(@Rechnungskreis, '')) = isnull(@Rechnungskreis, '') " +
                      " order by Versandart desc, KtoRechnungsempfaenger desc, Kto desc, KtoGruppe desc, Belegkennzeichen desc";

            // The filters treat a null rule column as a wildcard: isnull(column, @p) = @p holds
            // when the column is null or equals the value. For KtoRechnungsempfaenger, Versandart
            // and Rechnungskreis a null value counts as '', matching only rules whose column is
            // null or ''; for Belegkennzeichen, KtoGruppe and Kto a null value leaves the
            // comparison unknown, so no rule passes. Surviving set columns equal the Beleg's
            // value, so the descending sort, nulls lowest, ranks set before wildcard, Versandart
            // first: a rule fixing only Versandart outranks one fixing Kto, KtoGruppe and
            // Belegkennzeichen.
            IEnumerable<ErwDruckDataConfig> results = mandant.MainDevice.Query<ErwDruckDataConfig>(sql, new { Mandant = mandant.Id, kennzeichen = beleg.Belegkennzeichen, beleg.Erfassungsart, beleg.KtoGruppe, beleg.Kto, beleg.Versandart, beleg.KtoRechnungsempfaenger, Rechnungskreis = rechnungsempfaenger }, true);

            //Regeldetails zuordnen
            results.ForEach(p => p.DocumentConfig = ErwDruckDataConfigData.GetDocumentsConfig(mandant, p.ID));
            // Like the document rows, user rows are loaded one rule at a time, so n matching rules
            // cost 2n extra queries.
            results.ForEach(p => p.UserConfig = ErwDruckDataConfigData.GetUserConfig(mandant, p.ID));
            return results;
        }

        /// <summary>
        /// Loads one rule by primary key and fills its details using grundlagenId, which equals the
        /// rule's ID because the row matched on it.
        /// </summary>
        public static ErwDruckDataConfig Get(Mandant mandant, int grundlagenId)
        {
            var sql = "select * from abaErwDrucksteuerung with (readuncommitted) " +
                      "where Mandant = @Mandant " +
                      "and ID = @grundlagenId ";

            var result = mandant.MainDevice.QueryFirstOrDefault<ErwDruckDataConfig>(sql, new { Mandant = mandant.Id, grundlagenId});

            //Regeldetails zuordnen
            result.DocumentConfig = ErwDruckDataConfigData.GetDocumentsConfig(mandant, grundlagenId);
            result.UserConfig = ErwDruckDataConfigData.GetUserConfig(mandant, grundlagenId);

            return result;
        }

        /// <summary>
        /// Returns the most specific matching rule. When none matches, it returns a new empty
        /// ErwDruckDataConfig with ID 0 and null DocumentConfig and UserConfig, so callers always
        /// get an object and must tell the empty case apart, for example by ID 0. Get still loads
        /// details for every matching rule, though only the first is returned.
        /// </summary>
        public static ErwDruckDataConfig GetFirstOrDefault(Mandant mandant, DruckAbfBeleg beleg)
        {
            //kontrollieren, ob für den Beleg eine Config vorhanden ist
            var config = ErwDruckDataConfigData.Get(mandant, beleg);
            if(!config.Any())
                return new ErwDruckDataConfig();

            return config.FirstOrDefault();
        }

        /// <summary>
        /// Lists the document rows of one rule, matched by GrundlagenID within the Mandant; no
        /// order is given.
        /// </summary>
        public static IEnumerable<ErwDruckDataDocumentConfig> GetDocumentsConfig(Mandant mandant, int grundlagenId)
        {
            var sql = "select * from abaErwDrucksteuerungDokumente with (readuncommitted) " +
                      "where Mandant = @Mandant " +
                      "and GrundlagenID = @grundlagenId ";

            var result = mandant.MainDevice.Query<ErwDruckDataDocumentConfig>(sql, new { Mandant = mandant.Id, grundlagenId }, true);
            return result;
        }

        /// <summary>
        /// Lists the user rows of one rule, in the same way as GetDocumentsConfig.
        /// </summary>
        public static IEnumerable<ErwDruckDataUserConfig> GetUserConfig(Mandant mandant, int grundlagenId)
        {
            var sql = "select * from abaErwDrucksteuerungBenutzer with (readuncommitted) " +
                      "where Mandant = @Mandant " +
                      "and GrundlagenID = @grundlagenId ";

            var result = mandant.MainDevice.Query<ErwDruckDataUserConfig>(sql, new { Mandant = mandant.Id, grundlagenId }, true);
            return result;
        }
    }
}
