/*
 * Holds the label settings for one Mandant as keyed values. These include text fields such as
 * hints, EAN and ILN numbers and RFID reader settings, plus many int switches grouped by the
 * suffixes EK, VK, Lager and PPS. It also holds three child sets of document types and stock
 * movement types. Scalar properties use their own names as keys, while the child sets are stored
 * under keys prefixed with Grundlagen. The parameterless constructor fills those three sets with
 * empty ones; the element-based constructor creates none itself.
 */
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers
{
    public class GrundlagenItem : DataContainer
    {
        /// <summary>
        /// Assigning through the properties stores each new set via SetChild under its
        /// Grundlagen-prefixed key, so a fresh item already holds three empty children before any
        /// data is added.
        /// </summary>
        public GrundlagenItem()
        {
            BelegartenEK = new DataContainerSet<GrundlagenBelegartenItem>();
            BelegartenVK = new DataContainerSet<GrundlagenBelegartenItem>();
            Lagerbewegungsarten = new DataContainerSet<GrundlagenLagerbewegungsartenItem>();
        }

        /// <summary>
        /// Creates no child sets, so the three collections here are whatever GetChild returns for
        /// the given element.
        /// </summary>
        public GrundlagenItem(IDataContainerElement dc) : base(dc)
        {
        }
        
        /// <summary>
        /// Typed short, matching the menu containers but not GrundlagenBelegartenItem and
        /// GrundlagenLagerbewegungsartenItem, whose Mandant is int.
        /// </summary>
        public short Mandant
        {
            get => GetValue<short>(nameof(Mandant));
            set => this["Mandant"] = value;
        }

        public string MandantBezeichnung
        {
            get => GetValue<string>(nameof(MandantBezeichnung));
            set => this["MandantBezeichnung"] = value;
        }
        
        public string HinweisText
        {
            get => GetValue<string>(nameof(HinweisText));
            set => this["HinweisText"] = value;
        }
        
        public string EANLandeskennzahl
        {
            get => GetValue<string>(nameof(EANLandeskennzahl));
            set => this["EANLandeskennzahl"] = value;
        }
        
        public string ILNBetriebsnummer
        {
            get => GetValue<string>(nameof(ILNBetriebsnummer));
            set => this["ILNBetriebsnummer"] = value;
        }
        
        public string KundeVKPreis
        {
            get => GetValue<string>(nameof(KundeVKPreis));
            set => this["KundeVKPreis"] = value;
        }
        
        /// <summary>
        /// ReportPrinterDefinition, EtikettendruckSofort and FreieChargeneingabe are plain int
        /// keys; this class attaches no meaning to particular values.
        /// </summary>
        public int ReportPrinterDefinition
        {
            get => GetValue<int>(nameof(ReportPrinterDefinition));
            set => this["ReportPrinterDefinition"] = value;
        }
        
        public int EtikettendruckSofort
        {
            get => GetValue<int>(nameof(EtikettendruckSofort));
            set => this["EtikettendruckSofort"] = value;
        }
        
        public int FreieChargeneingabe
        {
            get => GetValue<int>(nameof(FreieChargeneingabe));
            set => this["FreieChargeneingabe"] = value;
        }

        /// <summary>
        /// The switches ending in EK, VK, Lager and PPS repeat the same idea per area, each stored
        /// under its own key, so changing the EK value leaves the VK and Lager values untouched.
        /// </summary>
        public int EtikettenOhneNachfrageEK
        {
            get => GetValue<int>(nameof(EtikettenOhneNachfrageEK));
            set => this["EtikettenOhneNachfrageEK"] = value;
        }
        
        public int EtikettenanzahlAenderbarEK
        {
            get => GetValue<int>(nameof(EtikettenanzahlAenderbarEK));
            set => this["EtikettenanzahlAenderbarEK"] = value;
        }
        
        public int ChargeSerienNrBeruecksichtigenEK
        {
            get => GetValue<int>(nameof(ChargeSerienNrBeruecksichtigenEK));
            set => this["ChargeSerienNrBeruecksichtigenEK"] = value;
        }
        
        /// <summary>
        /// HerstellerRFIDReader, AnschlussRFIDReader and RS232Port are free strings, and nothing
        /// here checks that they fit together.
        /// </summary>
        public string HerstellerRFIDReader
        {
            get => GetValue<string>(nameof(HerstellerRFIDReader));
            set => this["HerstellerRFIDReader"] = value;
        }
        
        public string AnschlussRFIDReader
        {
            get => GetValue<string>(nameof(AnschlussRFIDReader));
            set => this["AnschlussRFIDReader"] = value;
        }

        public string RS232Port
        {
            get => GetValue<string>(nameof(RS232Port));
            set => this["RS232Port"] = value;
        }

        public int EtikettenOhneNachfrageVK
        {
            get => GetValue<int>(nameof(EtikettenOhneNachfrageVK));
            set => this["EtikettenOhneNachfrageVK"] = value;
        }

        public int EtikettenanzahlAenderbarVK
        {
            get => GetValue<int>(nameof(EtikettenanzahlAenderbarVK));
            set => this["EtikettenanzahlAenderbarVK"] = value;
        }

        public int ChargeSerienNrBeruecksichtigenVK
        {
            get => GetValue<int>(nameof(ChargeSerienNrBeruecksichtigenVK));
            set => this["ChargeSerienNrBeruecksichtigenVK"] = value;
        }

        public int PreiseAusVKBeleg
        {
            get => GetValue<int>(nameof(PreiseAusVKBeleg));
            set => this["PreiseAusVKBeleg"] = value;
        }
        
        public int HandelsstuecklistenAufloesen
        {
            get => GetValue<int>(nameof(HandelsstuecklistenAufloesen));
            set => this["HandelsstuecklistenAufloesen"] = value;
        }

        public int EtikettenOhneNachfrageLager
        {
            get => GetValue<int>(nameof(EtikettenOhneNachfrageLager));
            set => this["EtikettenOhneNachfrageLager"] = value;
        }

        public int EtikettenanzahlAenderbarLager
        {
            get => GetValue<int>(nameof(EtikettenanzahlAenderbarLager));
            set => this["EtikettenanzahlAenderbarLager"] = value;
        }

        public int ChargeSerienNrBeruecksichtigenLager
        {
            get => GetValue<int>(nameof(ChargeSerienNrBeruecksichtigenLager));
            set => this["ChargeSerienNrBeruecksichtigenLager"] = value;
        }

        public int EtikettenOhneNachfragePPS
        {
            get => GetValue<int>(nameof(EtikettenOhneNachfragePPS));
            set => this["EtikettenOhneNachfragePPS"] = value;
        }

        public int EtikettenanzahlAenderbarPPS
        {
            get => GetValue<int>(nameof(EtikettenanzahlAenderbarPPS));
            set => this["EtikettenanzahlAenderbarPPS"] = value;
        }

        /// <summary>
        /// EtikettendruckModusPPS and EtikettendruckFertigmeldungPPS exist only for PPS, and PPS in
        /// turn has no ChargeSerienNrBeruecksichtigen switch like EK, VK and Lager.
        /// </summary>
        public int EtikettendruckModusPPS
        {
            get => GetValue<int>(nameof(EtikettendruckModusPPS));
            set => this["EtikettendruckModusPPS"] = value;
        }
        
        public int EtikettendruckFertigmeldungPPS
        {
            get => GetValue<int>(nameof(EtikettendruckFertigmeldungPPS));
            set => this["EtikettendruckFertigmeldungPPS"] = value;
        }
        
        /// <summary>
        /// A string, unlike the int switches around it, so it is read and written as text.
        /// </summary>
        public string EANNummerEntsprichtRVBEAN
        {
            get => GetValue<string>(nameof(EANNummerEntsprichtRVBEAN));
            set => this["EANNummerEntsprichtRVBEAN"] = value;
        }

        public int EtikettenPalAssi
        {
            get => GetValue<int>(nameof(EtikettenPalAssi));
            set => this["EtikettenPalAssi"] = value;
        }

        public int ErwEanNummernSucheArtikelsuche
        {
            get => GetValue<int>(nameof(ErwEanNummernSucheArtikelsuche));
            set => this["ErwEanNummernSucheArtikelsuche"] = value;
        }

        /// <summary>
        /// Stored under the key GrundlagenBelegartenEK rather than the property name, so code that
        /// addresses the child by key must use that string.
        /// </summary>
        public DataContainerSet<GrundlagenBelegartenItem> BelegartenEK
        {
            get => GetChild<DataContainerSet<GrundlagenBelegartenItem>>("GrundlagenBelegartenEK");
            set => SetChild(value, "GrundlagenBelegartenEK");
        }

        /// <summary>
        /// Same item type as BelegartenEK but kept under its own key, GrundlagenBelegartenVK.
        /// </summary>
        public DataContainerSet<GrundlagenBelegartenItem> BelegartenVK
        {
            get => GetChild<DataContainerSet<GrundlagenBelegartenItem>>("GrundlagenBelegartenVK");
            set => SetChild(value, "GrundlagenBelegartenVK");
        }

        /// <summary>
        /// Stored under GrundlagenLagerbewegungsarten and holds GrundlagenLagerbewegungsartenItem
        /// entries, not document types.
        /// </summary>
        public DataContainerSet<GrundlagenLagerbewegungsartenItem> Lagerbewegungsarten
        {
            get => GetChild<DataContainerSet<GrundlagenLagerbewegungsartenItem>>("GrundlagenLagerbewegungsarten");
            set => SetChild(value, "GrundlagenLagerbewegungsarten");
        }
    }
}
