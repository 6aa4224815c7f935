using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;


using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Wawi.Tools;
using Entis = belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Klasse zum Berechnen der Zusatzkosten
    /// </summary>
    public class ZusatzkostenCalculator
    {
        /// <summary>
        /// Initialisiert eine Instanz der <see cref="ZusatzkostenCalculator"/>-Klasse. 
        /// </summary>
        public ZusatzkostenCalculator()
        {
        }
        /// <summary>
        /// Initialisiert eine Instanz der <see cref="ZusatzkostenCalculator"/>-Klasse. 
        /// </summary>
        /// <param name="zusatzkostenArt">Die Zusatzkosten Art. Darf nicht null sein.</param>
        /// <exception cref="System.ArgumentNullException">zusatzkostenArt - Der Wert darf nicht null sein.</exception>
        public ZusatzkostenCalculator(Entis.ZusatzkostenArtItem zusatzkostenArt) : this()
        {
            // Only this constructor enforces a non-null type; after the parameterless one
            // ZusatzkostenArt stays null, which Clone and the null-conditional priority checks
            // allow for.
            this.ZusatzkostenArt = zusatzkostenArt ?? throw new ArgumentNullException(nameof(zusatzkostenArt));
        }

        /// <summary>
        /// Gibt den Status ob, die Kosten auf Paletten vorhanden sind oder nicht aus. (In der aktuellen WAWIVersion wird die Palette in der Position führend und nicht im Kopf)
        /// </summary>
        /// <value>
        ///   <c>true</c> mit Paletten; <c>false</c>  ohne Paletten.
        /// </value>
        [Obsolete("This property has NOT been initiated.")]
        public bool MitPaletten { get; set; }

        /// <summary>
        /// Gibt die Umlagebasis ohne Rahmenvertrag zurück oder setzt diese.
        /// </summary>
        /// <value>
        /// Die Umlagebasis ohne Rahmenvertrag.
        /// </value>
        public decimal UmlageBasis { get; set; }
        /// <summary>
        /// Gibt zurück oder setzt die Stammeinheit.
        /// </summary>
        /// <returns>Stammeinheit.</returns>
        public string UmlageBasisME { get; set; }
        /// <summary>
        /// Gibt die Nachkommastellen der Eigenwährung zurück oder setzt diese.
        /// </summary>
        /// <value>
        /// Die Nachkommastellen der Eigenwährung
        /// </value>
        public short WaehrungNks { get; set; }
        /// <summary>
        /// Gibt die Zusatzkosten Art zurück oder setzt diese.
        /// </summary>
        /// <returns>Die Zusatzkosten Art.</returns>
        public Entis.ZusatzkostenArtItem ZusatzkostenArt { get; set; }
        /// <summary>
        /// Gibt die IdListe der Leihcharge zurück oder setzt diese.
        /// </summary>
        /// <returns>Liste von Ids..</returns>
        public IList<int> RahmenvertragIdList { get; set; }

        /// <summary>
        /// Erstellt einen auf diesem Wert basierenden neuen <see cref="ZusatzkostenCalculator" />.
        /// </summary>
        /// <returns>Eine neue <see cref="System.Object" />, welche diese Kopie darstellt.</returns>
        public ZusatzkostenCalculator Clone()
        {
            // MemberwiseClone is shallow: RahmenvertragIdList and the string fields stay shared
            // with the original; only the cost type is cloned separately.
            ZusatzkostenCalculator clone = (ZusatzkostenCalculator)this.MemberwiseClone();
            if (this.ZusatzkostenArt != null)
                clone.ZusatzkostenArt = this.ZusatzkostenArt.Clone();
            return clone;
        }

        /// <summary>
        /// Initialisiert diese Instanz.
        /// </summary>
        /// <param name="man">Der Mandant.</param>
        /// <param name="beleg">Der Beleg.</param>
        /// <param name="positionen">Die Belegpositionen.</param>
        /// <param name="rahmenvertragIdList">The Id von Leihkartei</param>
        public void Initialize(Mandant man, Beleg beleg, IList<Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition> positionen, IList<int> rahmenvertragIdList)
        {
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));
            try
            {
                this.RahmenvertragIdList = rahmenvertragIdList;
                // A frame-contract lookup is used only when the id list has at least one entry; an
                // empty list behaves like null.
                InitializeUmlageBasisME(man, beleg, positionen, (rahmenvertragIdList != null && rahmenvertragIdList.Count > 0), rahmenvertragIdList);
                // Precision is taken from the home currency, so every rounding here uses its
                // number of decimals.
                this.WaehrungNks = man.WaehrungsManager.GetEigenwaehrung(-1).Nachkommastellen;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Initialisiert die Eigenschaft Umlagebasis bzw. Umlagebasis-ME'.
        /// </summary>
        /// <param name="man">Der Mandant.</param>
        /// <param name="beleg">Der Beleg.</param>
        /// <param name="positionen">Die Belegpositionen.</param>
        /// <param name="mitRahmenvertrag">true - wenn mit Rahmenvertrag gearbeitet wird, sonst false.</param>
        /// <param name="rahmenvertragIdList">Liste der Referenzen auf vorhandene Leihkarteinträge.</param>
        private void InitializeUmlageBasisME(Mandant man, Beleg beleg, IList<Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition> positionen, bool mitRahmenvertrag = false,
                                                                                                          IList<int> rahmenvertragIdList = null)
        {
            if (mitRahmenvertrag)
                this.UmlageBasisME = BasicFunctions.GetUmlageBasisME(man, beleg, this.ZusatzkostenArt, positionen, true, rahmenvertragIdList);
            else
                this.UmlageBasisME = BasicFunctions.GetUmlageBasisME(man, beleg, this.ZusatzkostenArt, positionen, false, null);
        }

        /// <summary>
        /// Berechnet die Zusatzkosten.
        /// </summary>
        /// <param name="zkItem">Die Zusatzkosten. Die Umlagebasis muss diesem Objekt bereits übergeben wurden sein.</param>
        public void Calculate(Entis.ZusatzkostenItem zkItem)
        {
            Calculate(zkItem, true);
        }

        /// <summary>
        /// Berechnet die Zusatzkosten.
        /// </summary>
        /// <param name="zkItem">Die Zusatzkosten. Die Umlagebasis muss diesem Objekt bereits übergeben wurden sein.</param>
        /// <param name="mitSplit">
        /// <c>true</c>  Split wird mitberücksichtigt und diese Splitkalkulation wird automatisch ausgeführt; <c>false</c> Split soll ohne Berücksichtigung bleiben.
        /// </param>
        public void Calculate(Entis.ZusatzkostenItem zkItem, bool mitSplit)
        {
            decimal ewAlt;
            decimal ewBerechnet;
            try
            {
                // The base is rebuilt from the split lines first, so the calculation below always
                // uses the current sum.
                CalculateUmlageBasis(zkItem);

                // A manually entered total is taken as it is and never recalculated from amount or
                // percentage.
                if (zkItem.IstGesamtBetragManuell)
                {
                    ewBerechnet = zkItem.GesamtBetragEw;
                }
                else
                {
                    // A non-zero amount takes precedence over the percentage; the percentage only
                    // counts when the amount is zero.
                    if (zkItem.Betrag != decimal.Zero)
                    {
                        // Example: base 200, amount 3, quotient 100 gives 200 * 3 / 100 = 6.
                        if (zkItem.Preisquotient == 1)
                            ewBerechnet = this.UmlageBasis * zkItem.Betrag;
                        else
                            ewBerechnet = (this.UmlageBasis * zkItem.Betrag / (decimal)zkItem.Preisquotient);
                    }
                    else if (zkItem.Prozentsatz != decimal.Zero)
                    {
                        // Example: base 500, 2 percent, quotient 1 gives 500 * 2 / 100 = 10.
                        if (zkItem.Preisquotient == 1)
                            ewBerechnet = (this.UmlageBasis * zkItem.Prozentsatz) / 100;
                        else
                            ewBerechnet = ((this.UmlageBasis * zkItem.Prozentsatz) / 100) / (decimal)zkItem.Preisquotient;
                    }
                    else
                        ewBerechnet = 0;

                    // Zero is not rounded; any other value is rounded to the home currency
                    // decimals.
                    if (ewBerechnet != decimal.Zero) ewBerechnet = Mathematic.Round(ewBerechnet, this.WaehrungNks);
                }

                // The value before priority is always stored, because the priority check on other
                // items compares against this field.
                zkItem.GesamtBetragEwInternOhnePrio = ewBerechnet;
                // Priorität berücksichtigen 
                ewAlt = ewBerechnet;
                if (zkItem.IstGesamtBetragManuell)
                {
                    // nicht überschreiben, wenn manuell eingegeben
                }
                else
                {
                    // Wenn Priorität oder Höhere Preis überschreiben den Betrag mit 0 Wert
                    if (this.ZusatzkostenArt?.Prioritaet == 0)
                    {
                        // Kein Prio gewählt --> Alter Betrag wird angezeigt
                    }
                    else if (ZkItemMitHoehererPrioritaetUndBetragVorhanden(zkItem)) ewAlt = 0;  // ZkItem mit höherer Priorität überschreibt, kein Betrag 
                    // An item beaten by a higher priority, meaning a smaller non-zero Prioritaet
                    // that carries a value, shows 0 while the internal value is kept.
                    if (ewAlt != decimal.Zero) ewAlt = Mathematic.Round(ewAlt, this.WaehrungNks);
                    zkItem.GesamtBetragEw = ewAlt;
                }
                // Without split, the split lines keep their previous values.
                if (!mitSplit) return;

                if (zkItem.ZusatzkostenSplit == null) return;
                // Split Kalkulation 
                foreach (Entis.ZusatzkostenSplitItem zk in zkItem.ZusatzkostenSplit)
                {
                    // Split lines without their own calculator are skipped.
                    zk.KostenCalculator?.Calculate(zk);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Berechnet die Umlagebasis unter Berücksichtigung der Umlage.
        /// </summary>
        /// <param name="zkItem">Der Zusatzkostenposition.</param>
        public void CalculateUmlageBasis(Entis.ZusatzkostenItem zkItem)
        {
            if (zkItem.ZusatzkostenSplit == null)
            {
                // With no split lines the base is 0, so calculated amounts and percentages also
                // come out as 0.
                UmlageBasis = (decimal)0.0;
                zkItem.UmlageBasis = (decimal)0.0; // **AT-944 Alle betroffenen Aenderungen sind so zu kennzeichnen, dass sie einfach wieder entfernt werden koennen!
            }
            else
            {
                // Only split lines linked to a position through a non-empty PosKeyGuid count
                // towards the base.
                decimal umlage = zkItem.ZusatzkostenSplit.Where(zkSplitItem => !string.IsNullOrEmpty(zkSplitItem.ParentPosInfo.PosKeyGuid)).Sum(zkSplitItem => zkSplitItem.UmlageBasis);
                UmlageBasis = umlage;
                zkItem.UmlageBasis = umlage;
                IList<string> ummlageBasisMeList =
                    zkItem.ZusatzkostenSplit.Where(zkSplitItem => !string.IsNullOrEmpty(zkSplitItem.ParentPosInfo.PosKeyGuid)).
                    Select(zkSplitItem => zkSplitItem.UmlageBasisME).Distinct().ToList();
                // No unit gives null, one unit gives that unit, and mixed units give the "diverse"
                // text.
                if (!ummlageBasisMeList.Any())
                    UmlageBasisME = null;
                else if (ummlageBasisMeList.Count() == 1)
                    UmlageBasisME = ummlageBasisMeList.FirstOrDefault();
                else
                    UmlageBasisME = Resources.Str_Diverse;
                zkItem.UmlageBasisME = UmlageBasisME;
            }
        }

        /// <summary>
        /// Berechnet die Umlagebasis für die Zusatzkostenkalkulation neu. Sie wird normalerweise vor dem Öffnen des Eingabeformulars aufgerufen.
        /// </summary>
        /// <param name="man">Der Mandant.</param>
        /// <param name="beleg">Der Beleg.</param>
        /// <param name="zkItem">Die Zusatzkosten.</param>
        public static void RefreshUmlageBasis(Mandant man, Beleg beleg, Entis.ZusatzkostenItem zkItem)
        {
            // Throws if ZusatzkostenSplit is null; each split line is refreshed from its document
            // position before the total is rebuilt.
            foreach (Entis.ZusatzkostenSplitItem zkSplitItem in zkItem.ZusatzkostenSplit)
            {
                Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition pos = BasicFunctions.GetBelegPositionByPosInfo(beleg, zkSplitItem.ParentPosInfo);
                ZusatzkostenSplitCalculator.RefreshUmlageBasis(man, pos, zkSplitItem);
            }
            // Uses the item's own calculator, which must be set, not this static context.
            zkItem.KostenCalculator.CalculateUmlageBasis(zkItem);
        }
        /// <summary>
        /// Ändert den Zusatzkostenitem mit der angegemenen Änderungsart
        /// </summary>
        /// <param name="zkItem">Der Zusatzkostenitem</param>
        /// <param name="aenderung">Änderungsart</param>
        public void ChangeZusatzkosten(Entis.ZusatzkostenItem zkItem, ZkEnum.ZusatzkostenAenderung aenderung)
        {
            try
            {
                switch (aenderung)
                {
                    // Returns at once; the split lines are not recalculated either.
                    case ZkEnum.ZusatzkostenAenderung.KeineAenderung:
                        return;
                    case ZkEnum.ZusatzkostenAenderung.Prozentsatz:
                        ChangeProzentsatz(zkItem);
                        break;
                    case ZkEnum.ZusatzkostenAenderung.Betrag:
                        ChangeBetrag(zkItem);
                        break;
                    case ZkEnum.ZusatzkostenAenderung.GesamtBetrag:
                        ChangeGesamtBetrag(zkItem);
                        break;
                    default:
                        throw new NotSupportedException($"Änderungsart '{aenderung}' nicht unterstützt.");
                }

                // Each change method has already run Calculate with split, so the split lines are
                // calculated a second time here.
                if (zkItem.ZusatzkostenSplit == null) return;

                // Split Kalkulation 
                foreach (Entis.ZusatzkostenSplitItem zk in zkItem.ZusatzkostenSplit)
                {
                    zk.KostenCalculator?.Calculate(zk);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        /// <summary>
        /// Ändert den Prozentsatz der Zusatzkosten
        /// </summary>
        /// <param name="zkItem">Der Zusatzkostenitem</param>
        private void ChangeProzentsatz(Entis.ZusatzkostenItem zkItem)
        {
            // Amount and percentage are kept mutually exclusive, so the amount is cleared to let
            // the percentage drive the calculation.
            decimal prozentsatz = zkItem.Prozentsatz;
            if (zkItem.Betrag != decimal.Zero) zkItem.Betrag = decimal.Zero;
            zkItem.Prozentsatz = prozentsatz;
            zkItem.IstEinzelpreisManuell = true;  // **AT-944 Alle betroffenen Aenderungen sind so zu kennzeichnen, dass sie einfach wieder entfernt werden koennen!
            zkItem.IstGesamtBetragManuell = false;  // **AT-944 Alle betroffenen Aenderungen sind so zu kennzeichnen, dass sie einfach wieder entfernt werden koennen!

            // Manual split amounts are reset so that the new value is distributed again; this
            // throws if ZusatzkostenSplit is null.
            zkItem.ZusatzkostenSplit.Where(p => p.IstBetragManuell).ToList().ForEach(p => p.IstBetragManuell = false);
            Calculate(zkItem);
        }
        /// <summary>
        /// Ändert den Betrag der Zusatzkosten
        /// </summary>
        /// <param name="zkItem">Der Zusatzkostenitem</param>
        private void ChangeBetrag(Entis.ZusatzkostenItem zkItem)
        {
            decimal betrag = zkItem.Betrag;
            // Clears the percentage so that the amount takes precedence in Calculate.
            if (zkItem.Prozentsatz != decimal.Zero) zkItem.Prozentsatz = decimal.Zero;
            zkItem.Betrag = betrag;
            zkItem.IstEinzelpreisManuell = true;  // **AT-944 Alle betroffenen Aenderungen sind so zu kennzeichnen, dass sie einfach wieder entfernt werden koennen!
            zkItem.IstGesamtBetragManuell = false;  // **AT-944 Alle betroffenen Aenderungen sind so zu kennzeichnen, dass sie einfach wieder entfernt werden koennen!

            zkItem.ZusatzkostenSplit.Where(p => p.IstBetragManuell).ToList().ForEach(p => p.IstBetragManuell = false);
            Calculate(zkItem);
        }
        /// <summary>
        /// Ändert den Gesamtbetrag der Zusatzkosten
        /// </summary>
        /// <param name="zkItem">Der Zusatzkostenitem</param>
        private void ChangeGesamtBetrag(Entis.ZusatzkostenItem zkItem)
        {

            decimal betragGesamt = zkItem.GesamtBetragEw;
            if (betragGesamt != decimal.Zero) betragGesamt = Mathematic.Round(betragGesamt, this.WaehrungNks);
            // Uses the base from the last calculation, not a new one; it is refreshed only by the
            // Calculate at the end.
            decimal umlageBasis = this.UmlageBasis;

            // The total is turned back into an amount when an amount is set or neither field is
            // set, otherwise into a percentage. Example: total 6, quotient 100, base 200 gives
            // amount 6 * 100 / 200 = 3.
            if (zkItem.Betrag != decimal.Zero || (zkItem.Betrag == decimal.Zero && zkItem.Prozentsatz == decimal.Zero))
            {
                // With a base of 0 the division is skipped and the total times the quotient is
                // used, so there is no divide-by-zero.
                if (umlageBasis != decimal.Zero)
                    zkItem.Betrag = (betragGesamt * zkItem.Preisquotient) / umlageBasis;
                else
                    zkItem.Betrag = betragGesamt * zkItem.Preisquotient;

                zkItem.Prozentsatz = decimal.Zero;
            }
            else
            {
                if (umlageBasis != decimal.Zero)
                    zkItem.Prozentsatz = (betragGesamt * 100 * zkItem.Preisquotient) / umlageBasis;
                else
                    zkItem.Prozentsatz = betragGesamt * 100 * zkItem.Preisquotient;
                zkItem.Betrag = decimal.Zero;
            }
            zkItem.GesamtBetragEw = betragGesamt;
            // Marking the total as manual makes Calculate keep it as it is and skip the priority
            // override.
            zkItem.IstGesamtBetragManuell = true;  // **AT-944 Alle betroffenen Aenderungen sind so zu kennzeichnen, dass sie einfach wieder entfernt werden koennen!
            zkItem.IstEinzelpreisManuell = false;  // **AT-944 Alle betroffenen Aenderungen sind so zu kennzeichnen, dass sie einfach wieder entfernt werden koennen!

            zkItem.ZusatzkostenSplit.Where(p => p.IstBetragManuell).ToList().ForEach(p => p.IstBetragManuell = false);
            Calculate(zkItem);
        }
        /// <summary>
        /// Prüft, ob es einen Zusatzkostenitem gibt, der eine höhere Priorität hat und einen Betrag enthält.
        /// </summary>
        /// <param name="zkItem1">Der Zusatzkostenitem</param>
        /// <returns> 
        ///                     <c>true</c> - wenn Priorität höher ist und einen Wert enthält, ansonsten false.
        /// </returns>
        private bool ZkItemMitHoehererPrioritaetUndBetragVorhanden(Entis.ZusatzkostenItem zkItem1)
        {
            IList<Entis.ZusatzkostenItem> list;

            try
            {
                // Zkitem abholen, die höhere Priorität haben und Betrag enthalten.
                list = zkItem1.ParentCollection.Where(p => (p.ZusatzkostenArt?.Prioritaet != 0 &&
                                                                 p.ZusatzkostenArt?.Prioritaet < ZusatzkostenArt?.Prioritaet) &&
                                                                 p.GesamtBetragEwInternOhnePrio != decimal.Zero).ToList();

                // Any single match is enough to set this item's shown total to 0.
                if (list.Any())
                    return true;

                return false;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

    }
}
