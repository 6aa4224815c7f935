/*
 * Computes how the total amount of an additional cost is split across document positions.
 * Initialize reads a position's quantity settings, its currency precision and, for allocation by
 * weight, its weight, and then derives the position's allocation basis. Calculate divides a split
 * item's basis by the parent's basis to get a factor, applies that factor to the parent's total
 * amount and rounds the result to the currency's decimals. ChangeZusatzkosten works in the other
 * direction: a manually entered split amount sets the parent's total, and the parent is then
 * recalculated. ZusatzkostenArt must be set before Initialize or InitializeUmlageBasis is called.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using belnetor.Shared.FromSage;
using ArtikelMengenart = Renlarex.OfficeLine.Data.Entities.ArtikelMengenart;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Klasse zur Berechnung der Zusatzkostenaufteilung
    /// </summary>
    public class ZusatzkostenSplitCalculator
    {
        #region Constructors

        /// <summary>
        /// Constructor
        /// </summary>
        public ZusatzkostenSplitCalculator()
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="zusatzkostenArt"></param>
        public ZusatzkostenSplitCalculator(ZusatzkostenArtItem zusatzkostenArt) : this()
        {
            // Only this constructor sets ZusatzkostenArt. With the parameterless constructor it
            // stays null until assigned, and the initialize methods dereference it without a
            // check.
            ZusatzkostenArt = zusatzkostenArt ?? throw new ArgumentNullException("zusatzkostenArt");
        }

        #endregion Constructors

        #region Properties

        /// <summary>
        /// Gibt an ob die Kosten mit Paletten gerechnet werden sollen.
        /// </summary>
        [Obsolete("This property has NOT been initiated.")]
        public bool MitPaletten { get; set; }

        /// <summary>
        /// Umrechnungsfaktor der Menge
        /// </summary>
        public decimal MengeVkUmrechnung { get; set; }

        /// <summary>
        /// Gibt an der wievielte Stelle die Handelsmengen gerundet werden
        /// </summary>
        public short MengeVkNks { get; set; }

        /// <summary>
        /// Gewicht des Artikels
        /// </summary>
        public decimal? ArtikelGewicht { get; set; }

        /// <summary>
        /// Bezugspreis.
        /// </summary>
        public decimal UmlageBasis { get; set; }

        /// <summary>
        /// Mengeneinheit zu den Basismengen.
        /// </summary>
        public string UmlageBasisME { get; set; }

        /// <summary>
        /// Gibt an, wie genau eine Eigenwährung gerundet wird
        /// </summary>
        public short WaehrungNks { get; set; }

        /// <summary>
        /// Zusatzkostenart.
        /// </summary>
        public ZusatzkostenArtItem ZusatzkostenArt { get; set; }

        #endregion Properties

        #region Methods

        /// <summary>
        /// Gibt eine neue Instanz des <see cref="ZusatzkostenSplitCalculator"/> zurück.
        /// </summary>
        /// <returns>Instanz des <see cref="ZusatzkostenSplitCalculator"/>.</returns>
        public ZusatzkostenSplitCalculator Clone()
        {
            // MemberwiseClone copies every value property and the UmlageBasisME reference.
            // ZusatzkostenArt is then replaced by the result of its own Clone().
            ZusatzkostenSplitCalculator clone = (ZusatzkostenSplitCalculator)MemberwiseClone();
            if (ZusatzkostenArt != null) clone.ZusatzkostenArt = ZusatzkostenArt.Clone();

            return clone;
        }

        /// <summary>
        /// Initialisiert den Berechner.
        /// </summary>
        /// <param name="man">Mandant-Instanz</param>
        /// <param name="position">Belegposition.</param>
        /// <param name="ravId">Pseudo Unique-Id des Rahmenvertrags.</param>
        public void Initialize(Mandant man, BelegPosition position, int? ravId)
        {
            // Only position is checked here. A null man fails later inside the try block, where
            // the exception is logged and rethrown.
            if (position == null) throw new ArgumentNullException("position");

            try
            {
                if (!ravId.HasValue)
                    ravId = BasicFunctions.GetPositionRahmenvertragId(position);

                // The weight is loaded here, so the weight case in InitializeUmlageBasis finds it
                // already set and skips a second lookup.
                if (ZusatzkostenArt.Umlageverfahren == ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachGewicht)
                    ArtikelGewicht = ArtikelData.GetArtikelGewicht(man, position.Artikelnummer, position.AuspraegungsHandle, false);

                // Both quantity settings must be in place before InitializeUmlageBasis runs,
                // because its UmlageNachMengeVerkauf case passes them to ArtikelMengen.Transform.
                MengeVkNks = position.MengeHandelNks;
                // A factor of 0 is replaced by 1, so the conversion never receives 0. A factor
                // such as 2.5 is kept as it is.
                MengeVkUmrechnung = position.UmrechnungsfaktorHandelME == 0 ? 1 : position.UmrechnungsfaktorHandelME;
                InitializeUmlageBasis(man, position);
                InitializeUmlageBasisME(man, position);
                // The precision comes from the client's own currency and later drives the rounding
                // in Calculate and ChangeSplitBetrag.
                WaehrungNks = man.WaehrungsManager.GetEigenwaehrung(-1).Nachkommastellen;
            }
            catch (Exception ex)
            {
                // The exception is logged and then rethrown with its original stack trace, so the
                // caller decides how to handle it. Every other try block in this class follows the
                // same pattern.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Methode zum initialisieren der Umlagebasis ME anhand von Umlageverfahren.
        /// </summary>
        /// <param name="man">Mandant-Instanz</param>
        /// <param name="position">Belegposition.</param>
        public void InitializeUmlageBasisME(Mandant man, BelegPosition position)
        {
            // The position is passed as a one-element list together with its parent document, so
            // the unit is determined from this single position.
            UmlageBasisME = BasicFunctions.GetUmlageBasisME(man, position.Parent, ZusatzkostenArt, new List<BelegPosition>() { position });
        }

        /// <summary>
        /// Methode zum initialisieren der Umlagebasis anhand von Umlageverfahren.
        /// </summary>
        /// <param name="man">Mandant-Instanz</param>
        /// <param name="position">Belegposition.</param>
        public void InitializeUmlageBasis(Mandant man, BelegPosition position)
        {
            // Each allocation method maps to one basis value. An unknown method throws
            // NotSupportedException and leaves UmlageBasis unchanged.
            switch (ZusatzkostenArt.Umlageverfahren)
            {
                case ZkEnum.ZusatzkostenUmlageverfahren.KeineUmlage:
                    UmlageBasis = 1;
                    break;

                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachWert:
                    UmlageBasis = position.GesamtpreisInternEW;
                    break;

                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachGewicht:
                    // If Initialize has not preloaded the weight, for example when this is reached
                    // through RefreshUmlageBasis, it is fetched here and kept in ArtikelGewicht.
                    if (!ArtikelGewicht.HasValue)
                        ArtikelGewicht = ArtikelData.GetArtikelGewicht(man, position.Artikelnummer, position.AuspraegungsHandle, false);
                    // A missing weight counts as 0. For example, 2.5 per base unit times a base
                    // quantity of 40 gives a basis of 100.
                    UmlageBasis = ArtikelGewicht.GetValueOrDefault() * position.MengeBasis;
                    break;

                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEAnzahl:
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEGewicht:
                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVELademeter:
                    // The three VE methods yield 0 unless MitPaletten is true; only then is the
                    // basis taken from GetVeUmlageBasis.
                    UmlageBasis = 0;
                    if (MitPaletten) UmlageBasis = GetVeUmlageBasis(man, position);
                    break;

                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMenge:
                    UmlageBasis = position.Menge;
                    break;

                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeBasis:
                    UmlageBasis = position.MengeBasis;
                    break;

                case ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachMengeVerkauf:
                    // Positions counted in Menge use their quantity directly. Any other position
                    // has its base quantity converted by ArtikelMengen.Transform, using the
                    // MengeVkUmrechnung and MengeVkNks values set in Initialize.
                    if (position.Mengenart == ArtikelMengenart.Menge)
                        UmlageBasis = position.Menge;
                    else
                        UmlageBasis = ArtikelMengen.Transform(position.MengeBasis, MengeVkUmrechnung, false, MengeVkNks, 0);
                    break;

                default:
                    throw new NotSupportedException(string.Format(Resources.errUmlageverfahrenX0nichtUnterstuetzt, ZusatzkostenArt.Umlageverfahren));
            }
        }

        /// <summary>
        /// Lädt die VE-Anzahl und VE-Gewicht.
        /// </summary>
        /// <param name="man">Mandant-Instanz</param>
        /// <param name="position">Belegposition.</param>
        /// <returns>Wert der ZK-Umlage.</returns>
        private decimal GetVeUmlageBasis(Mandant man, BelegPosition position)
        {
            try
            {
                decimal veAnzahl;
                decimal umlageBasis;
                decimal sumVeAnzahl = 0;
                decimal sumUmlageBasis = 0;
                decimal sumUmlageBasisMin = 0;

                // With a minimum VE weight, three values are computed: the basis using the
                // minimum, the basis using the actual weight, and the VE count.
                if (ZusatzkostenArt.Umlageverfahren == ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEGewicht &&
                    ZusatzkostenArt.MindestgewichtVE != 0)
                {
                    umlageBasis = BasicFunctions.CalcBelegPositionVeUmlageBasis(man, position, ZusatzkostenArt.Umlageverfahren, ZusatzkostenArt.MindestgewichtVE);
                    sumUmlageBasisMin += umlageBasis;
                    umlageBasis = BasicFunctions.CalcBelegPositionVeUmlageBasis(man, position, ZusatzkostenArt.Umlageverfahren);
                    sumUmlageBasis += umlageBasis;
                    veAnzahl = BasicFunctions.CalcBelegPositionVeUmlageBasis(man, position, ZkEnum.ZusatzkostenUmlageverfahren.UmlageNachVEAnzahl);
                    sumVeAnzahl += veAnzahl;

                    decimal avgVeGewicht = 0;
                    // A VE count of 0 leaves the average at 0 instead of dividing by zero. With a
                    // positive minimum, this selects the minimum-based value.
                    if (sumVeAnzahl != 0) avgVeGewicht = Decimal.Divide(sumUmlageBasis, sumVeAnzahl);

                    // Example: an actual weight of 300 over 4 VE averages 75. With a minimum of
                    // 100, the minimum-based value is returned; with a minimum of 50, the actual
                    // 300 is returned.
                    return avgVeGewicht > ZusatzkostenArt.MindestgewichtVE ? sumUmlageBasis : sumUmlageBasisMin;
                }

                // When there is no minimum weight, and for VE count or loading metres, the basis
                // comes straight from a single call for the configured method.
                umlageBasis = BasicFunctions.CalcBelegPositionVeUmlageBasis(man, position, ZusatzkostenArt.Umlageverfahren);
                return umlageBasis;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Aktualisiert die Umlagebasis einer übergebenen Position.
        /// </summary>
        /// <param name="man">Mandant-Instanz</param>
        /// <param name="position">Wawi-Position.</param>
        /// <param name="zkSplitItem">Zusatzkosten-Split-Position.</param>
        public static void RefreshUmlageBasis(Mandant man, BelegPosition position, ZusatzkostenSplitItem zkSplitItem)
        {
            // Being static, this method uses the split item's own calculator, so that item's
            // allocation method and cached weight apply. Only the calculator's UmlageBasis is
            // recomputed; Faktor and BetragEW stay as they are.
            zkSplitItem.KostenCalculator.InitializeUmlageBasis(man, position);
        }

        /// <summary>
        /// Berechnet den Faktor und Betrag der Zusatzkosten zur übergebenen Zusatzkostenaufteilungsposition.
        /// </summary>
        /// <param name="zkSplitItem">ZusatzkostenSplitItem.</param>
        public void Calculate(ZusatzkostenSplitItem zkSplitItem)
        {
            try
            {
                double faktor = 0.0d;

                // An item with a manually entered amount keeps its stored factor, so only its
                // amount is recomputed from the parent's total.
                if (zkSplitItem.IstBetragManuell)
                {
                    faktor = zkSplitItem.Faktor;
                }
                else
                {
                    // The factor is this item's share of the parent's basis; for example, 50 of
                    // 200 gives 0.25. Equal values give exactly 1.0 without floating-point
                    // division, and a parent basis of 0 gives a factor of 0 instead of dividing by
                    // zero.
                    decimal umlageBasisParent = zkSplitItem.ParentCollection.ParentZusatzkostenItem.UmlageBasis;

                    if (umlageBasisParent != decimal.Zero)
                        if (decimal.Equals(zkSplitItem.UmlageBasis, umlageBasisParent))
                            faktor = 1.0d;
                        else
                            faktor = (double)zkSplitItem.UmlageBasis / (double)umlageBasisParent;
                    else
                        faktor = 0;

                    // Only a derived factor is written back; a manual item's factor is left as
                    // stored.
                    zkSplitItem.Faktor = faktor;
                }

                decimal betragEW;

                // A factor of exactly 1 copies the parent's total unchanged, avoiding a round trip
                // through double. Otherwise the total is scaled: for example, a total of 80 at
                // factor 0.25 gives 20.
                if (decimal.Equals((decimal)zkSplitItem.Faktor, decimal.One))
                    betragEW = zkSplitItem.ParentCollection.ParentZusatzkostenItem.GesamtBetragEw;
                else
                    betragEW = (decimal)((double)zkSplitItem.ParentCollection.ParentZusatzkostenItem.GesamtBetragEw * zkSplitItem.Faktor);

                // Rounding to WaehrungNks decimals means the amounts of several items can differ
                // slightly from the parent's total; for example, three thirds of 100 give 33.33
                // each. An amount of zero is not rounded.
                if (betragEW != decimal.Zero)
                    betragEW = Mathematic.Round(betragEW, WaehrungNks);

                zkSplitItem.BetragEW = betragEW;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Methode zum Ändern der Zusatzkosten.
        /// </summary>
        /// <param name="zkSplitItem">ZusatzkostenSplitItem.</param>
        /// <param name="aenderung">Aenderungsart.</param>
        public void ChangeZusatzkosten(ZusatzkostenSplitItem zkSplitItem, ZkEnum.ZusatzkostenAenderung aenderung)
        {
            try
            {
                // Only SplitBetrag triggers a recalculation. KeineAenderung leaves everything as
                // it is, and any other value throws NotSupportedException.
                bool reCalculate = false;

                switch (aenderung)
                {
                    case ZkEnum.ZusatzkostenAenderung.KeineAenderung:
                        break;

                    case ZkEnum.ZusatzkostenAenderung.SplitBetrag:
                        ChangeSplitBetrag(zkSplitItem);
                        reCalculate = true;
                        break;

                    default:
                        throw new NotSupportedException(
                            string.Format("Änderungsart '{0}' nicht unterstützt.", aenderung));
                }

                // Once the parent's total has changed, the parent item is recalculated through its
                // own calculator. This step is skipped when the split item has no parent
                // collection.
                if (reCalculate && zkSplitItem.ParentCollection != null)
                {
                    ZusatzkostenItem parentItem = zkSplitItem.ParentCollection.ParentZusatzkostenItem;
                    parentItem.KostenCalculator.Calculate(parentItem);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Methode zum Ändern des SplitBetrags der Zusatzkosten im Splitfenster.
        /// </summary>
        /// <param name="zkSplitItem">ZusatzkostenSplitItem.</param>
        private void ChangeSplitBetrag(ZusatzkostenSplitItem zkSplitItem)
        {
            // The entered amount is rounded to currency precision before the parent's total is
            // derived from it. The item's own BetragEW is not rewritten here.
            decimal betrag = zkSplitItem.BetragEW;
            if (betrag != decimal.Zero)
                betrag = Mathematic.Round(betrag, WaehrungNks);

            // The factor decides how the entered amount feeds back. At factor 0 the item takes no
            // share, so the parent's total stays as it is. At factor 1 the amount becomes the
            // whole total, and every other item with a non-zero factor is set to 0.
            if (decimal.Equals((decimal)zkSplitItem.Faktor, decimal.Zero))
            {
                // nicht umlegbare ZK
            }
            else if (decimal.Equals((decimal)zkSplitItem.Faktor, decimal.One))
            {
                // 100%ige Umlage
                zkSplitItem.ParentCollection.ParentZusatzkostenItem.GesamtBetragEw = betrag;

                // Alle anderen auf 0
                zkSplitItem.ParentCollection
                           .Where(p => p != zkSplitItem && !decimal.Equals((decimal)p.Faktor, decimal.Zero))
                           .ToList()
                           .ForEach(p => p.Faktor = 0.0d);
            }
            else if (!decimal.Equals((decimal)zkSplitItem.Faktor, decimal.Zero))
            {
                // Any other factor scales the amount back up to a total; for example, 30 at factor
                // 0.25 sets the parent's total to 120.
                zkSplitItem.ParentCollection.ParentZusatzkostenItem.GesamtBetragEw = (decimal)((double)betrag / zkSplitItem.Faktor);
            }

            // Marking the item as manual makes Calculate keep its factor instead of deriving a new
            // one from the bases.
            zkSplitItem.IstBetragManuell = true;
        }

        #endregion Methods
    }
}
