/*
 * Defines KostenBaseItem, a change-tracked record of actual (Ist) and planned (Soll) production
 * costs, hours and prices, and ChargeKosten, which adds a fixed article, Auspraegung and Charge
 * identity to it. Every property setter goes through HandleNewValue, which rounds the value,
 * stores it and raises the shared dirty flag only on a real change. SetDirty is the only way to
 * clear that flag. CalculateKosten turns the Ist costs into one amount using weighting factors
 * from BerechnungConfig. CopyTo transfers a chosen subset of values to another item, and
 * ResetKosten sets the cost fields back to null.
 */
using System;

using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    /// <summary>
    /// The identity is set once in the constructor and cannot change afterwards; FaBelId is a plain
    /// auto-property, so assigning it does not touch the dirty flag, unlike the inherited cost
    /// properties.
    /// </summary>
    public class ChargeKosten : KostenBaseItem
    {
        public ChargeKosten(string artikel, int auspraegungId, string charge)
        {
            Artikel = artikel;
            AuspraegungId = auspraegungId;
            Charge = charge;
        }

        public string Artikel { get; }

        public int AuspraegungId { get; }

        public string Charge { get; }
        public int FaBelId { get; set; }
        /// <summary>
        /// True when any of the nine production cost categories is above zero; a null compares as
        /// false, so null, zero and negative amounts all count as no cost. Zusatzkosten and
        /// KostenManuell are not considered, and the test is stricter than HasKostenPps, which
        /// counts any nonzero value, negatives included.
        /// </summary>
        public bool HasProductionKosten
        {
            get
            {
                if (KostenArbeitsplatz > 0) return true;
                if (KostenArbeitsplatzLohn > 0) return true;
                if (KostenFremdfertigung > 0) return true;
                if (KostenKosten > 0) return true;
                if (KostenMaterial > 0) return true;
                if (KostenStillstand > 0) return true;
                if (KostenStillstandLohn > 0) return true;
                if (KostenVerschnitt > 0) return true;
                if (KostenWerkzeug > 0) return true;
                return false;
            }
        }

        /// <summary>
        /// Uses the same "artikel:auspraegungId:charge" format as ChargenKostenItem.CollectionKey,
        /// for example "A100:5:C1", so keys built by both types match for the same identity.
        /// </summary>
        public static string CollectionKey(string artikel, int auspraegungId, string charge) => $"{artikel}:{auspraegungId}:{charge}";

        /// <summary>
        /// Adds nothing to the base calculation; the result equals KostenBaseItem.CalculateKosten
        /// for the same configuration.
        /// </summary>
        public override decimal CalculateKosten(BerechnungConfig kostenConfig)
        {
            var result = base.CalculateKosten(kostenConfig);
            return result;
        }
    }

    public class KostenBaseItem
    {
        /// <summary>
        /// One flag for the whole item: any property change raises it, IsDirty reads it, and only
        /// SetDirty lowers it.
        /// </summary>
        private bool _dirty;
        private decimal? _preis;
        private decimal? _preisOld;
        /// <summary>
        /// Ist amounts of seven of the nine production cost categories used by CalculateKosten,
        /// HasKostenPps and HasProductionKosten; _kostenArbeitsplatzLohn and _kostenStillstandLohn
        /// below are the other two.
        /// </summary>
        private decimal? _kostenArbeitsplatz;
        private decimal? _kostenMaterial;
        private decimal? _kostenKosten;
        private decimal? _kostenFremdfertigung;
        private decimal? _kostenStillstand;
        private decimal? _kostenWerkzeug;
        private decimal? _kostenVerschnitt;

        /// <summary>
        /// Soll counterparts of the cost categories, plus _kostenGesamt; none of them enters
        /// CalculateKosten.
        /// </summary>
        private decimal? _kostenArbeitsplatzGesamt;
        private decimal? _kostenMaterialGesamt;
        private decimal? _kostenKostenGesamt;
        private decimal? _kostenFremdfertigungGesamt;
        private decimal? _kostenStillStandGesamt;
        private decimal? _kostenWerkzeugGesamt;
        private decimal? _kostenVerschnittGesamt;
        private decimal? _kostenGesamt;

        private decimal? _fertigungsmenge;
        private decimal? _arbeitsplatzAnzahlStunden;
        private decimal? _arbeitsplatzAnzahlStundenGesamt;
        private decimal? _stillstandAnzahlStunden;
        private decimal? _stillstandAnzahlStundenGesamt;

        private decimal? _kostenArbeitsplatzLohn;
        private decimal? _kostenArbeitsplatzLohnGesamt;
        private decimal? _kostenStillstandLohn;
        private decimal? _kostenStillstandLohnGesamt;

        private bool? _istKostenGeaendert;
        private bool? _istKostenManuell;

        private decimal? _preisLager;
        private decimal? _preisVk;
        private decimal? _preisEk;
        private decimal? _preisDifferenz;

        private decimal? _zusatzkosten;
        private decimal? _zusatzkostenGesamt;
        /// <summary>
        /// The only double field, rounded to 8 places instead of the 4 used for the decimal fields.
        /// </summary>
        private double? _zusatzkostenPro1;

        /// <summary>
        /// Manual amount, added with FactorMan in CalculateKosten and copied by CopyTo only on
        /// request.
        /// </summary>
        private decimal? _kostenManuell;
        private decimal? _kostenManuellGesamt;

        private decimal? _anzahlStundenArbeitsplatz;
        private decimal? _anzahlStundenStillstand;


        [SqlIgnoreProperty]
        public bool IsDirty => _dirty;

        /// <summary>
        /// Verrechnungswert zum Zeitpunkt der Rückmeldung
        /// </summary>
        [SqlColumnNameProperty("USER_EK")]
        public decimal? Preis
        {
            get => _preis;
            // Each setter delegates to HandleNewValue, so decimal values are rounded to 4 places
            // before they are stored: assigning 1.23456 reads back as 1.2346.
            set => HandleNewValue(value, ref _preis);
        }

        /// <summary>
        /// Vorheriger Verrechnungswert
        /// </summary>
        [SqlIgnoreProperty]
        public decimal? PreisOld
        {
            get => _preisOld;
            set => HandleNewValue(value, ref _preisOld);
        }

        /// <summary>
        /// Rückmeldung - Arbeitsplatzkosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenArbeitsplatz")]
        public decimal? KostenArbeitsplatz
        {
            get => _kostenArbeitsplatz;
            set => HandleNewValue(value, ref _kostenArbeitsplatz);
        }

        /// <summary>
        /// Rückmeldung - Arbeitsplatzkosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenArbeitsplatzGesamt")]
        public decimal? KostenArbeitsplatzGesamt
        {
            get => _kostenArbeitsplatzGesamt;
            set => HandleNewValue(value, ref _kostenArbeitsplatzGesamt);
        }

        /// <summary>
        /// Rückmeldung - Arbeitsplatz Lohnkosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenArbeitsplatzLohn")]
        public decimal? KostenArbeitsplatzLohn
        {
            get => _kostenArbeitsplatzLohn;
            set => HandleNewValue(value, ref _kostenArbeitsplatzLohn);
        }

        /// <summary>
        /// Rückmeldung - Arbeitsplatz Lohnkosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenArbeitsplatzLohnGesamt")]
        public decimal? KostenArbeitsplatzLohnGesamt
        {
            get => _kostenArbeitsplatzLohnGesamt;
            set => HandleNewValue(value, ref _kostenArbeitsplatzLohnGesamt);
        }

        /// <summary>
        /// Rückmeldung - Materialkosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenMaterial")]
        public decimal? KostenMaterial
        {
            get => _kostenMaterial;
            set => HandleNewValue(value, ref _kostenMaterial);
        }

        /// <summary>
        /// Rückmeldung - Materialkosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenMaterialGesamt")]
        public decimal? KostenMaterialGesamt
        {
            get => _kostenMaterialGesamt;
            set => HandleNewValue(value, ref _kostenMaterialGesamt);
        }

        /// <summary>
        /// Rückmeldung - Sonstige Kosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenKosten")]
        public decimal? KostenKosten
        {
            get => _kostenKosten;
            set => HandleNewValue(value, ref _kostenKosten);
        }

        /// <summary>
        /// Rückmeldung - Sonstige Kosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenKostenGesamt")]
        public decimal? KostenKostenGesamt
        {
            get => _kostenKostenGesamt;
            set => HandleNewValue(value, ref _kostenKostenGesamt);
        }

        /// <summary>
        /// Rückmeldung - Fremdfertigungskosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenFremdfertigung")]
        public decimal? KostenFremdfertigung
        {
            get => _kostenFremdfertigung;
            set => HandleNewValue(value, ref _kostenFremdfertigung);
        }

        /// <summary>
        /// Rückmeldung - Fremdfertigungskosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenFremdfertigungGesamt")]
        public decimal? KostenFremdfertigungGesamt
        {
            get => _kostenFremdfertigungGesamt;
            set => HandleNewValue(value, ref _kostenFremdfertigungGesamt);
        }

        /// <summary>
        /// Rückmeldung - Stillstandskosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenStillStand")]
        public decimal? KostenStillstand
        {
            get => _kostenStillstand;
            set => HandleNewValue(value, ref _kostenStillstand);
        }

        /// <summary>
        /// Rückmeldung - Stillstandskosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenStillStandGesamt")]
        public decimal? KostenStillStandGesamt
        {
            get => _kostenStillStandGesamt;
            set => HandleNewValue(value, ref _kostenStillStandGesamt);
        }

        /// <summary>
        /// Rückmeldung - Stillstand Lohnkosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenStillStandLohn")]
        public decimal? KostenStillstandLohn
        {
            get => _kostenStillstandLohn;
            set => HandleNewValue(value, ref _kostenStillstandLohn);
        }

        /// <summary>
        /// Rückmeldung - Stillstand Lohnkosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenStillStandLohnGesamt")]
        public decimal? KostenStillstandLohnGesamt
        {
            get => _kostenStillstandLohnGesamt;
            set => HandleNewValue(value, ref _kostenStillstandLohnGesamt);
        }

        /// <summary>
        /// Rückmeldung - Verschnittkosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenVerschnitt")]
        public decimal? KostenVerschnitt
        {
            get => _kostenVerschnitt;
            set => HandleNewValue(value, ref _kostenVerschnitt);
        }

        /// <summary>
        /// Rückmeldung - Verschnittkosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenVerschnittGesamt")]
        public decimal? KostenVerschnittGesamt
        {
            get => _kostenVerschnittGesamt;
            set => HandleNewValue(value, ref _kostenVerschnittGesamt);
        }

        /// <summary>
        /// Rückmeldung - Werkzeugkosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenWerkzeug")]
        public decimal? KostenWerkzeug
        {
            get => _kostenWerkzeug;
            set => HandleNewValue(value, ref _kostenWerkzeug);
        }

        /// <summary>
        /// Rückmeldung - Werkzeugkosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenWerkzeugGesamt")]
        public decimal? KostenWerkzeugGesamt
        {
            get => _kostenWerkzeugGesamt;
            set => HandleNewValue(value, ref _kostenWerkzeugGesamt);
        }

        /// <summary>
        /// Rückmeldung - Gesamtkosten
        /// </summary>
        [SqlColumnNameProperty("USER_KostenGesamt")]
        public decimal? KostenGesamt
        {
            get => _kostenGesamt;
            set => HandleNewValue(value, ref _kostenGesamt);
        }

        /// <summary>
        /// Rückmeldung - Menge lt. Auftrag
        /// </summary>
        [SqlColumnNameProperty("USER_Fertigungsmenge")]
        public decimal? Fertigungsmenge
        {
            get => _fertigungsmenge;
            set => HandleNewValue(value, ref _fertigungsmenge);
        }

        /// <summary>
        /// Rückmeldung - Aufwandszeit Ist [h]
        /// </summary>
        [SqlColumnNameProperty("USER_ArbeitsplatzAnzahlStunden")]
        public decimal? ArbeitsplatzAnzahlStunden
        {
            get => _arbeitsplatzAnzahlStunden;
            set => HandleNewValue(value, ref _arbeitsplatzAnzahlStunden);
        }

        /// <summary>
        /// Rückmeldung - Aufwandszeit Soll [h]
        /// </summary>
        [SqlColumnNameProperty("USER_ArbeitsplatzAnzahlStundenGesamt")]
        public decimal? ArbeitsplatzAnzahlStundenGesamt
        {
            get => _arbeitsplatzAnzahlStundenGesamt;
            set => HandleNewValue(value, ref _arbeitsplatzAnzahlStundenGesamt);
        }

        /// <summary>
        /// Rückmeldung - Stillstandzeit Ist [h]
        /// </summary>
        [SqlColumnNameProperty("USER_StillstandAnzahlStunden")]
        public decimal? StillstandAnzahlStunden
        {
            get => _stillstandAnzahlStunden;
            set => HandleNewValue(value, ref _stillstandAnzahlStunden);
        }

        /// <summary>
        /// Rückmeldung - Stillstandzeit Soll [h]
        /// </summary>
        [SqlColumnNameProperty("USER_StillstandAnzahlStundenGesamt")]
        public decimal? StillstandAnzahlStundenGesamt
        {
            get => _stillstandAnzahlStundenGesamt;
            set => HandleNewValue(value, ref _stillstandAnzahlStundenGesamt);
        }

        /// <summary>
        /// Zeigt an, dass sich die Kosten geändert haben
        /// </summary>
        [SqlColumnNameProperty("USER_IstKostenGeaendert")]
        public bool? IstKostenGeaendert
        {
            get => _istKostenGeaendert;
            set => HandleNewValue(value, ref _istKostenGeaendert);
        }

        /// <summary>
        /// Zeigt an, dass die Kosten manuell geändert wurden
        /// </summary>
        [SqlColumnNameProperty("USER_IstKostenManuell")]
        public bool? IstKostenManuell
        {
            get => _istKostenManuell;
            set => HandleNewValue(value, ref _istKostenManuell);
        }

        /// <summary>
        /// Aktueller Lagerpreis des Artikels aus ARTIKELPREISE
        /// </summary>
        [SqlColumnNameProperty("USER_PreisLager")]
        public decimal? PreisLager
        {
            get => _preisLager;
            set => HandleNewValue(value, ref _preisLager);
        }

        /// <summary>
        /// Aktueller Verkaufspreis des Artikels aus ARTIKELPREISE
        /// </summary>
        [SqlColumnNameProperty("USER_PreisVK")]
        public decimal? PreisVk
        {
            get => _preisVk;
            set => HandleNewValue(value, ref _preisVk);
        }

        /// <summary>
        /// Aktueller Einkaufspreis des Artikels aus ARTIKELPREISE
        /// </summary>
        [SqlColumnNameProperty("USER_PreisEK")]
        public decimal? PreisEk
        {
            get => _preisEk;
            set => HandleNewValue(value, ref _preisEk);
        }

        /// <summary>
        /// Kostenaufschlag = Summe Kostenarten (Aktueller Preis aus ARTIKELPREISE – Auftragsgewicht über alle Rückmeldungen)
        /// </summary>
        [SqlColumnNameProperty("USER_PreisDifferenz")]
        public decimal? KostenDifferenz
        {
            // The property name and column name differ here: KostenDifferenz is stored in the
            // column USER_PreisDifferenz through the field _preisDifferenz.
            get => _preisDifferenz;
            set => HandleNewValue(value, ref _preisDifferenz);
        }

        /// <summary>
        /// Separate from ArbeitsplatzAnzahlStunden despite the similar name; CopyTo copies both,
        /// but ResetKosten nulls only ArbeitsplatzAnzahlStunden and leaves this one untouched.
        /// </summary>
        [SqlIgnoreProperty]
        public decimal? AnzahlStundenArbeitsplatz
        {
            get => _anzahlStundenArbeitsplatz;
            set => HandleNewValue(value, ref _anzahlStundenArbeitsplatz);
        }

        /// <summary>
        /// CopyTo copies this value but not the similarly named StillstandAnzahlStunden, while
        /// ResetKosten nulls StillstandAnzahlStunden and leaves this one untouched.
        /// </summary>
        [SqlIgnoreProperty]
        public decimal? AnzahlStundenStillstand
        {
            get => _anzahlStundenStillstand;
            set => HandleNewValue(value, ref _anzahlStundenStillstand);
        }

        /// <summary>
        /// Rückmeldung - Zusatzkosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_Zusatzkosten")]
        public decimal? Zusatzkosten
        {
            get => _zusatzkosten;
            set => HandleNewValue(value, ref _zusatzkosten);
        }

        /// <summary>
        /// Rückmeldung - Zusatzkosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_ZusatzkostenGesamt")]
        public decimal? ZusatzkostenGesamt
        {
            get => _zusatzkostenGesamt;
            set => HandleNewValue(value, ref _zusatzkostenGesamt);
        }

        [SqlIgnoreProperty]
        public double? ZusatzkostenPro1
        {
            get => _zusatzkostenPro1;
            // Uses the double overload of HandleNewValue, so the value is rounded to 8 decimal
            // places.
            set => HandleNewValue(value, ref _zusatzkostenPro1);
        }

        /// <summary>
        /// Rückmeldung - manuelle Kosten Ist
        /// </summary>
        [SqlColumnNameProperty("USER_KostenManuell")]
        public decimal? KostenManuell
        {
            get => _kostenManuell;
            set => HandleNewValue(value, ref _kostenManuell);
        }

        /// <summary>
        /// Rückmeldung - manuelle Kosten Soll
        /// </summary>
        [SqlColumnNameProperty("USER_KostenManuellGesamt")]
        public decimal? KostenManuellGesamt
        {
            get => _kostenManuellGesamt;
            set => HandleNewValue(value, ref _kostenManuellGesamt);
        }

        /// <summary>
        /// Sets the flag directly, without comparing anything; InitAfterRead and both Clone methods
        /// use it to set the flag to a chosen state.
        /// </summary>
        public void SetDirty(bool dirty)
        {
            _dirty = dirty;
        }

        /// <summary>
        /// The instance must be a ChargenKostenItem, or the cast throws InvalidCastException; the
        /// copy is shallow, and its dirty flag is matched to this item's.
        /// </summary>
        public ChargenKostenItem Clone()
        {
            var result = (ChargenKostenItem)MemberwiseClone();
            if (result.IsDirty != _dirty)
                result.SetDirty(_dirty);
            return result;
        }

        /// <summary>
        /// Transfers hours, quantity, the nine Ist costs, the extra costs and the prices to another
        /// item; copyKostenManuell decides whether the manual amount goes along.
        /// </summary>
        public void CopyTo(KostenBaseItem item, bool copyKostenManuell)
        {
            // Every assignment goes through the target's setters, so the target becomes dirty only
            // for values that differ after rounding.
            item.AnzahlStundenArbeitsplatz = AnzahlStundenArbeitsplatz;
            item.AnzahlStundenStillstand = AnzahlStundenStillstand;
            item.ArbeitsplatzAnzahlStunden = ArbeitsplatzAnzahlStunden;
            item.Fertigungsmenge = Fertigungsmenge;

            item.KostenArbeitsplatz = KostenArbeitsplatz;
            item.KostenArbeitsplatzLohn = KostenArbeitsplatzLohn;
            item.KostenFremdfertigung = KostenFremdfertigung;
            item.KostenKosten = KostenKosten;
            item.KostenMaterial = KostenMaterial;
            item.KostenStillstand = KostenStillstand;
            item.KostenStillstandLohn = KostenStillstandLohn;
            item.KostenVerschnitt = KostenVerschnitt;
            item.KostenWerkzeug = KostenWerkzeug;
            item.Zusatzkosten = Zusatzkosten;
            item.ZusatzkostenPro1 = ZusatzkostenPro1;
            
            // Of the Soll fields, only ZusatzkostenGesamt is copied here; KostenGesamt follows
            // below with its own fallback.
            item.ZusatzkostenGesamt = ZusatzkostenGesamt;

            if (KostenManuell.HasValue && KostenManuell.Value != 0)
                KostenManuell = KostenManuell;

            // Manual costs are transferred only on request, so by default the target keeps its own
            // KostenManuell.
            if (copyKostenManuell)
                item.KostenManuell = KostenManuell;

            // Verkaufspreis darf nicht 0
            item.KostenGesamt = KostenGesamt.GetValueOrDefault() == 0 ? Preis : KostenGesamt;
            // Preis and PreisEk are copied unchanged; PreisOld, PreisLager, PreisVk,
            // KostenDifferenz, IstKostenGeaendert and IstKostenManuell are not transferred.
            item.Preis = Preis;
            item.PreisEk = PreisEk;
        }

        /// <summary>
        /// Takes one of three paths: no costs at all, production costs present, or only
        /// Zusatzkosten or KostenManuell present. Then it adds the weighted extra and manual
        /// amounts.
        /// </summary>
        public virtual decimal CalculateKosten(BerechnungConfig kostenConfig)
        {
            // When no cost of any kind is nonzero, Preis is returned without any factor (0 when
            // null), even if PreisEk is higher.
            if (!HasKosten())
                return Preis ?? 0;

            decimal result;

            bool hasKostenPps = HasKostenPps();

            // Production-cost path: a weighted sum of the nine Ist categories, with nulls counted
            // as 0. Example: KostenArbeitsplatz 10 with FactorAP 1 and KostenMaterial 5 with
            // FactorMA 2 gives 10 + 10 = 20.
            if (hasKostenPps)
            {
                // Rückmeldung Ist - Soll
                result =
                    KostenArbeitsplatz.GetValueOrDefault() * (decimal)kostenConfig.FactorAP +
                    KostenArbeitsplatzLohn.GetValueOrDefault() * (decimal)kostenConfig.FactorAPL +
                    KostenMaterial.GetValueOrDefault() * (decimal)kostenConfig.FactorMA +
                    KostenFremdfertigung.GetValueOrDefault() * (decimal)kostenConfig.FactorFF +
                    KostenKosten.GetValueOrDefault() * (decimal)kostenConfig.FactorKO +
                    KostenStillstand.GetValueOrDefault() * (decimal)kostenConfig.FactorSS +
                    KostenStillstandLohn.GetValueOrDefault() * (decimal)kostenConfig.FactorSSLO +
                    KostenVerschnitt.GetValueOrDefault() * (decimal)kostenConfig.FactorVS +
                    KostenWerkzeug.GetValueOrDefault() * (decimal)kostenConfig.FactorWZ;
            }
            else
            {
                // Reached only when the nonzero amount is Zusatzkosten or KostenManuell; the base
                // is the larger of PreisEk and Preis, with nulls as 0. Example: PreisEk 8, Preis
                // 10 and Zusatzkosten 2 with FactorZk 1 gives 10 + 2 = 12.
                result = Math.Max(PreisEk ?? 0, Preis ?? 0);
            }

            // Added on both paths, on top of the base; the total is not rounded here, unlike
            // values stored through the setters.
            if (Zusatzkosten != null && Zusatzkosten != 0)
            {
                result += Zusatzkosten.GetValueOrDefault() * (decimal)kostenConfig.FactorZk;
            }

            // Example continued: adding KostenManuell 5 with FactorMan 1 to 12 gives 17.
            if (KostenManuell != null && KostenManuell != 0)
            {
                result += KostenManuell.GetValueOrDefault() * (decimal)kostenConfig.FactorMan;
            }

            return result;
        }

        /// <summary>
        /// Sets the Ist costs, hours, quantity, PreisLager, PreisVk, extra and manual amounts and
        /// most Soll fields to null.
        /// </summary>
        protected void ResetKosten()
        {
            // Each null assignment marks the item dirty only if the field held a value.
            KostenArbeitsplatz = null;
            KostenArbeitsplatzLohn = null;
            KostenMaterial = null;
            KostenKosten = null;
            KostenFremdfertigung = null;
            KostenStillstand = null;
            KostenStillstandLohn = null;
            KostenVerschnitt = null;
            KostenWerkzeug = null;
            ArbeitsplatzAnzahlStunden = null;
            StillstandAnzahlStunden = null;
            Fertigungsmenge = null;

            // Left untouched: Preis, PreisOld, PreisEk, KostenDifferenz, KostenGesamt,
            // KostenArbeitsplatzLohnGesamt, KostenStillstandLohnGesamt, AnzahlStundenArbeitsplatz,
            // AnzahlStundenStillstand, IstKostenGeaendert and IstKostenManuell.
            PreisLager = null;
            PreisVk = null;
            Zusatzkosten = null;
            ZusatzkostenPro1 = null;   

            ZusatzkostenGesamt = null;
            KostenManuell = null;

            KostenArbeitsplatzGesamt = null;
            KostenMaterialGesamt = null;
            KostenKostenGesamt = null;
            KostenFremdfertigungGesamt = null;
            KostenStillStandGesamt = null;
            KostenVerschnittGesamt = null;
            KostenWerkzeugGesamt = null;
            ArbeitsplatzAnzahlStundenGesamt = null;
            StillstandAnzahlStundenGesamt = null;
            KostenManuellGesamt = null;
        }

        private bool HasKosten()
        {
            // True if Zusatzkosten, KostenManuell or any production category is nonzero; null
            // counts the same as 0.
            return ((Zusatzkosten != null && Zusatzkosten != 0) || (KostenManuell != null && KostenManuell != 0) || HasKostenPps());
        }

        private bool HasKostenPps()
        {
            // True if any of the nine production categories is nonzero; nulls count as 0, and
            // negative amounts count as costs.
            return !(KostenArbeitsplatz.GetValueOrDefault() == 0
                     && KostenArbeitsplatzLohn.GetValueOrDefault() == 0
                     && KostenMaterial.GetValueOrDefault() == 0
                     && KostenFremdfertigung.GetValueOrDefault() == 0
                     && KostenKosten.GetValueOrDefault() == 0
                     && KostenStillstand.GetValueOrDefault() == 0
                     && KostenStillstandLohn.GetValueOrDefault() == 0
                     && KostenVerschnitt.GetValueOrDefault() == 0
                     && KostenWerkzeug.GetValueOrDefault() == 0);
        }

        private void HandleNewValue(decimal? newValue, ref decimal? propValue)
        {
            // Rounds to 4 places with the default MidpointRounding.ToEven, so 2.00005 becomes
            // 2.0000 and 2.00015 becomes 2.0002.
            if (newValue != null)
                newValue = Math.Round(newValue.GetValueOrDefault(), 4);

            // The rounded value is compared through the boxed values. Two nulls are equal, and
            // decimals compare by value, so 1.0 and 1.00 count as unchanged, as does setting
            // 1.23456 on a field holding 1.2346.
            if (Equals(newValue, propValue))
                return;

            // Only a real change stores the value and raises the flag; an equal assignment never
            // lowers it.
            propValue = newValue;
            _dirty = true;
        }

        private void HandleNewValue(double? newValue, ref double? propValue)
        {
            // Same scheme as the decimal overload but with 8 places; only ZusatzkostenPro1 uses
            // it.
            if (newValue != null)
                newValue = Math.Round(newValue.GetValueOrDefault(), 8);

            if (Equals(newValue, propValue))
                return;

            propValue = newValue;
            _dirty = true;
        }

        private void HandleNewValue(bool? newValue, ref bool? propValue)
        {
            // No rounding; only IstKostenGeaendert and IstKostenManuell use this overload.
            if (Equals(newValue, propValue))
                return;

            propValue = newValue;
            _dirty = true;
        }
    }
}
