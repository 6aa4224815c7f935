/*
 * Holds the numeric property IDs of the disposition settings stored per mandant, and reads those
 * settings. Every ID except TerminierungsArt lies in the range 250200500 to 250200599.
 * GetMandantenPropertyItems filters on that range and matches TerminierungsArt separately.
 */
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Disposition
{
    public static class ManPropDisposition
    {
        /// <summary>
        /// Each constant is compared with MandantenItem.Eigenschaft. The values are IDs of
        /// settings, not the settings themselves.
        /// </summary>
        public const int PlanermittlungAufBasis = 250200501;
        public const int HistorischeAbgaenge = 250200502;
        public const int Planungszyklus = 250200503;
        public const int WarnzeitraumBlau = 250200504;
        public const int SicherheitsbestandBeruecksichtigen = 250200505;
        public const int MindestbestandBeruecksichtigen = 250200506;
        public const int Beschaffungszyklus = 250200507;
        public const int InaktiveArtikel = 250200508;
        public const int Statistikzeitraum = 250200509;
        public const int StandardabweichungZeitraum = 250200510;
        public const int StandardabweichungDatenherkunft = 250200511;
        public const int AbcAnalyseArtikelA = 250200512;
        public const int AbcAnalyseArtikelB = 250200513;
        public const int AbcAnalyseArtikelX = 250200522;
        public const int AbcAnalyseArtikelY = 250200523;        
        public const int AbcAnalyseVkMitRessourcen = 250200514;
        public const int PlanAusVkGewichtung = 250200515;
        public const int StandortBeruecksichtigen = 250200516;
        public const int PlanAusVkTrend = 250200518;
        public const int PlanAusVkWachstumsFaktor = 250200519;
        public const int PlanAusVkSaisonfaktorGlaetten = 250200520;
        public const int GrundartikelAnzeigen = 250200521;
        public const int SicherheitsbestandABCHerkunft = 250200524;
        public const int AutomatischeWbzAusWareneingang = 250200525;
        public const int Anzeigemodus = 250200526;
        public const int EKBelegKennzeichen = 250200527;
        public const int MHDausschliessen = 250200528;
        public const int WBZRahmen = 250200529;
        public const int PPPSWiederbeschaffungszeit = 250200530;
        public const int SaisonfaktorBezug = 250200531;
        public const int SaisonfaktorZeitraum = 250200532;
        public const int SaisonfaktorHerkunft = 250200533;
        public const int PlanAusVkHerkunft = 250200536;
        public const int AbcHerkunft = 250200535;

        /// <summary>
        /// This ID lies outside the range filter, so GetMandantenPropertyItems matches it with an
        /// explicit equality test. Any further ID outside the range would need the same test.
        /// </summary>
        public const int TerminierungsArt = 250207814;

        public const int VKBelegKennzeichen = 250200537;
        public const int PrioritaetVerwenden = 250200538;

        public const int Restlaufzeit = 250200539;
        public const int MaterialOhneFertigmeldung = 250200541;        
        public const int HerkunftWiederbeschaffungszeit = 250200542;
        public const int AnzahlTageAusfuehrungszeitLoeschen = 250200543;
        public const int LieferterminMitQualitaetssicherungszeit = 250200544;

        public static List<MandantenItem> GetMandantenPropertyItems(Mandant mandant)
        {
            // Keeps only entries whose PartnerId is exactly "*" and whose Eigenschaft is in the
            // range or equals TerminierungsArt. The range also admits IDs with no constant here,
            // such as 250200517 or 250200534. ToList materializes the result, so an empty list
            // comes back when nothing matches.
            return mandant.MainDevice.Entities.Mandanten.GetList(mandant.Id).Where(p => ((p.Eigenschaft >= 250200500 && p.Eigenschaft <= 250200599) || p.Eigenschaft == TerminierungsArt) && p.PartnerId == "*").ToList();
        }

    }
}
