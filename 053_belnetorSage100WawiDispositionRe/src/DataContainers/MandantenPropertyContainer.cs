/*
 * Holds the disposition settings of one mandant as a typed view over a data container:
 * article-plan sources, document indicators, periods, ABC thresholds and various switches. Every
 * property except one maps directly to a field of the same name. The getter converts with GetValue
 * and the setter writes through the indexer, with no checks or defaults of its own.
 * PlanermittlungAufBasisBitsValue has no field and no setter; it is recomputed on each read as the
 * sum of five integer settings. PPPSWiederbeschaffungszeit is stored under a key spelled
 * differently from its property name.
 */
using System;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Wawi.RealTimeData.DataContainers;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.DataContainers
{
    public class MandantenPropertyContainer : Renlarex.Core.Data.DataContainer
    {
        #region constructor...
        /// <summary>
        /// Creates an empty container with no settings filled in.
        /// </summary>
        public MandantenPropertyContainer()
         : base()
        {
        }
        /// <summary>
        /// Wraps an existing container element, so the property values come from its fields.
        /// </summary>
        public MandantenPropertyContainer(IDataContainerElement dc)
            : base(dc)
        {
        }
        #endregion

        /// <summary>
        /// Stored as Int16, so values outside -32768 to 32767 cannot be set through this property.
        /// </summary>
        public Int16 Mandant
        {
            get { return GetValue<Int16>("Mandant"); }
            set { this["Mandant"] = value; }
        }

        public string HinweisText
        {
            get { return GetValue<string>("HinweisText"); }
            set { this["HinweisText"] = value; }
        }

        /// <summary>
        /// The value is the plain sum of the five settings, so it is a valid bit mask only if each
        /// holds 0 or a power of two that no other setting uses. For example, Absatzplanung 1,
        /// OffeneRV 2, OffeneAftraege 4 and the other two 0 give 7. Two settings that hold the same
        /// nonzero value add together instead of combining as bits.
        /// </summary>
        public int PlanermittlungAufBasisBitsValue
        {
            get
            {
                return
                    PlanermittlungAufBasisBitAbsatzplanung +
                    PlanermittlungAufBasisBitOffeneRV +
                    PlanermittlungAufBasisBitOffeneAftraege +
                    PlanermittlungAufBasisBitOffeneAftraegeAktion +
                    PlanermittlungAufBasisBitFertigungsbedarf;
            }
        }

        /// <summary>
        /// One of the five summands of PlanermittlungAufBasisBitsValue. Changing any of them
        /// changes that sum on its next read.
        /// </summary>
        public int PlanermittlungAufBasisBitAbsatzplanung
        {
            get { return GetValue<int>("PlanermittlungAufBasisBitAbsatzplanung"); }
            set { this["PlanermittlungAufBasisBitAbsatzplanung"] = value; }
        }

        public int PlanermittlungAufBasisBitOffeneRV
        {
            get { return GetValue<int>("PlanermittlungAufBasisBitOffeneRV"); }
            set { this["PlanermittlungAufBasisBitOffeneRV"] = value; }
        }

        public int PlanermittlungAufBasisBitOffeneAftraege
        {
            get { return GetValue<int>("PlanermittlungAufBasisBitOffeneAftraege"); }
            set { this["PlanermittlungAufBasisBitOffeneAftraege"] = value; }
        }

        public int PlanermittlungAufBasisBitOffeneAftraegeAktion
        {
            get { return GetValue<int>("PlanermittlungAufBasisBitOffeneAftraegeAktion"); }
            set { this["PlanermittlungAufBasisBitOffeneAftraegeAktion"] = value; }
        }

        /// <summary>
        /// The last summand of PlanermittlungAufBasisBitsValue; a new source must be added to that
        /// sum explicitly.
        /// </summary>
        public int PlanermittlungAufBasisBitFertigungsbedarf
        {
            get { return GetValue<int>("PlanermittlungAufBasisBitFertigungsbedarf"); }
            set { this["PlanermittlungAufBasisBitFertigungsbedarf"] = value; }
        }

        /// <summary>
        /// A string setting, passed through as text with no parsing here.
        /// </summary>
        public string HistorischeAbgaenge
        {
            get { return GetValue<string>("HistorischeAbgaenge"); }
            set { this["HistorischeAbgaenge"] = value; }
        }

        /// <summary>
        /// EKBelegKennzeichen and VKBelegKennzeichen are separate string fields; neither setter
        /// checks its value.
        /// </summary>
        public string EKBelegKennzeichen
        {
            get { return GetValue<string>("EKBelegKennzeichen"); }
            set { this["EKBelegKennzeichen"] = value; }
        }

        public string VKBelegKennzeichen
        {
            get { return GetValue<string>("VKBelegKennzeichen"); }
            set { this["VKBelegKennzeichen"] = value; }
        }

        public string Anzeigemodus
        {
            get { return GetValue<string>("Anzeigemodus"); }
            set { this["Anzeigemodus"] = value; }
        }

        public string MHDausschliessen
        {
            get { return GetValue<string>("MHDausschliessen"); }
            set { this["MHDausschliessen"] = value; }
        }

        public int WBZRahmen
        {
            get { return GetValue<int>("WBZRahmen"); }
            set { this["WBZRahmen"] = value; }
        }

        /// <summary>
        /// The property name is PPPSWiederbeschaffungszeit, but both accessors use the key
        /// "PpsWiederbeschaffungszeit". Code that reads the container by key must use that
        /// spelling.
        /// </summary>
        public int PPPSWiederbeschaffungszeit
        {
            get { return GetValue<int>("PpsWiederbeschaffungszeit"); }
            set { this["PpsWiederbeschaffungszeit"] = value; }
        }

        /// <summary>
        /// Integer switches like this one accept any int; no range is enforced here.
        /// </summary>
        public int AutomatischeWbzAusWareneingang
        {
            get { return GetValue<int>("AutomatischeWbzAusWareneingang"); }
            set { this["AutomatischeWbzAusWareneingang"] = value; }
        }

        public int Planungszyklus
        {
            get { return GetValue<int>("Planungszyklus"); }
            set { this["Planungszyklus"] = value; }
        }

        /// <summary>
        /// Stored as a plain int; any unit or limit is up to the code that reads it.
        /// </summary>
        public int WarnzeitraumBlau
        {
            get { return GetValue<int>("WarnzeitraumBlau"); }
            set { this["WarnzeitraumBlau"] = value; }
        }

        /// <summary>
        /// SicherheitsbestandBeruecksichtigen and MindestbestandBeruecksichtigen are independent
        /// integer fields, and neither affects the other.
        /// </summary>
        public int SicherheitsbestandBeruecksichtigen
        {
            get { return GetValue<int>("SicherheitsbestandBeruecksichtigen"); }
            set { this["SicherheitsbestandBeruecksichtigen"] = value; }
        }

        public int MindestbestandBeruecksichtigen
        {
            get { return GetValue<int>("MindestbestandBeruecksichtigen"); }
            set { this["MindestbestandBeruecksichtigen"] = value; }
        }

        public int Beschaffungszyklus
        {
            get { return GetValue<int>("Beschaffungszyklus"); }
            set { this["Beschaffungszyklus"] = value; }
        }

        public int InaktiveArtikel
        {
            get { return GetValue<int>("InaktiveArtikel"); }
            set { this["InaktiveArtikel"] = value; }
        }

        /// <summary>
        /// Statistikzeitraum and StandardabweichungZeitraum are read and written separately, even
        /// when they hold the same period.
        /// </summary>
        public int Statistikzeitraum
        {
            get { return GetValue<int>("Statistikzeitraum"); }
            set { this["Statistikzeitraum"] = value; }
        }

        public int StandardabweichungZeitraum
        {
            get { return GetValue<int>("StandardabweichungZeitraum"); }
            set { this["StandardabweichungZeitraum"] = value; }
        }

        public string StandardabweichungDatenherkunft
        {
            get { return GetValue<string>("StandardabweichungDatenherkunft"); }
            set { this["StandardabweichungDatenherkunft"] = value; }
        }

        /// <summary>
        /// The four ABC threshold settings are decimals stored as given. No ordering between A and
        /// B, or between X and Y, is enforced.
        /// </summary>
        public decimal AbcAnalyseArtikelA
        {
            get { return GetValue<decimal>("AbcAnalyseArtikelA"); }
            set { this["AbcAnalyseArtikelA"] = value; }
        }

        public decimal AbcAnalyseArtikelB
        {
            get { return GetValue<decimal>("AbcAnalyseArtikelB"); }
            set { this["AbcAnalyseArtikelB"] = value; }
        }

        public decimal AbcAnalyseArtikelX
        {
            get { return GetValue<decimal>("AbcAnalyseArtikelX"); }
            set { this["AbcAnalyseArtikelX"] = value; }
        }

        public decimal AbcAnalyseArtikelY
        {
            get { return GetValue<decimal>("AbcAnalyseArtikelY"); }
            set { this["AbcAnalyseArtikelY"] = value; }
        }

        public int AbcAnalyseVkMitRessourcen
        {
            get { return GetValue<int>("AbcAnalyseVkMitRessourcen"); }
            set { this["AbcAnalyseVkMitRessourcen"] = value; }
        }

        public string PlanAusVkGewichtung
        {
            get { return GetValue<string>("PlanAusVkGewichtung"); }
            set { this["PlanAusVkGewichtung"] = value; }
        }

        public int StandortBeruecksichtigen
        {
            get { return GetValue<int>("StandortBeruecksichtigen"); }
            set { this["StandortBeruecksichtigen"] = value; }
        }

        public int WbzQszBeruecksichtigen
        {
            get { return GetValue<int>("WbzQszBeruecksichtigen"); }
            set { this["WbzQszBeruecksichtigen"] = value; }
        }

        public int PlanAusVkTrend
        {
            get { return GetValue<int>("PlanAusVkTrend"); }
            set { this["PlanAusVkTrend"] = value; }
        }

        /// <summary>
        /// A decimal factor stored as given; nothing here clamps it or applies it to any value.
        /// </summary>
        public decimal PlanAusVkWachstumsFaktor
        {
            get { return GetValue<decimal>("PlanAusVkWachstumsFaktor"); }
            set { this["PlanAusVkWachstumsFaktor"] = value; }
        }

        public int PlanAusVkSaisonfaktorGlaetten
        {
            get { return GetValue<int>("PlanAusVkSaisonfaktorGlaetten"); }
            set { this["PlanAusVkSaisonfaktorGlaetten"] = value; }
        }

        public int GrundartikelAnzeigen
        {
            get { return GetValue<int>("GrundartikelAnzeigen"); }
            set { this["GrundartikelAnzeigen"] = value; }
        }

        /// <summary>
        /// A string setting; like the other string fields here, it is stored without checks.
        /// </summary>
        public string SicherheitsbestandABCHerkunft
        {
            get { return GetValue<string>("SicherheitsbestandABCHerkunft"); }
            set { this["SicherheitsbestandABCHerkunft"] = value; }
        }

        public string SaisonfaktorBezug
        {
            get { return GetValue<string>("SaisonfaktorBezug"); }
            set { this["SaisonfaktorBezug"] = value; }
        }

        public string SaisonfaktorZeitraum
        {
            get { return GetValue<string>("SaisonfaktorZeitraum"); }
            set { this["SaisonfaktorZeitraum"] = value; }
        }

        public string SaisonfaktorHerkunft
        {
            get { return GetValue<string>("SaisonfaktorHerkunft"); }
            set { this["SaisonfaktorHerkunft"] = value; }
        }

        public string PlanAusVkHerkunft
        {
            get { return GetValue<string>("PlanAusVkHerkunft"); }
            set { this["PlanAusVkHerkunft"] = value; }
        }

        /// <summary>
        /// The type of scheduling, stored as an int with no check on its value.
        /// </summary>
        public int TerminierungsArt
        {
            get { return GetValue<int>("TerminierungsArt"); }
            set { this["TerminierungsArt"] = value; }
        }

        /// <summary>
        /// The properties from here to the end use expression-bodied accessors and behave exactly
        /// like the block-bodied ones above.
        /// </summary>
        public int AbcHerkunft { get => GetValue<int>("AbcHerkunft"); set => this["AbcHerkunft"] = value; }

        public int PrioritaetVerwenden { get => GetValue<int>("PrioritaetVerwenden"); set => this["PrioritaetVerwenden"] = value; }

        public int Restlaufzeit { get => GetValue<int>("Restlaufzeit"); set => this["Restlaufzeit"] = value; }

        public int MaterialOhneFertigmeldung { get => GetValue<int>("MaterialOhneFertigmeldung"); set => this["MaterialOhneFertigmeldung"] = value; }

        public int HerkunftWiederbeschaffungszeit { get => GetValue<int>("HerkunftWiederbeschaffungszeit"); set => this["HerkunftWiederbeschaffungszeit"] = value; }

        /// <summary>
        /// A day count stored as given; nothing here stops it from being zero or negative.
        /// </summary>
        public int AnzahlTageAusfuehrungszeitLoeschen { get => GetValue<int>("AnzahlTageAusfuehrungszeitLoeschen"); set => this["AnzahlTageAusfuehrungszeitLoeschen"] = value; }
    }
}
