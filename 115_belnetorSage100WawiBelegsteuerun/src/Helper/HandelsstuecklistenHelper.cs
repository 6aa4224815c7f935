/*
 * Keeps a trade bill of materials on a document position consistent. The main container holds the
 * position's quantity in one of three units, together with conversion factors. Its Elemente list
 * holds component rows that point to their parent through Stueckliste and
 * StuecklisteAuspraegungID. Calculate runs the full chain: it resolves the unit from the unit name
 * and converts quantity and unit price into that unit. It then scales each element's base quantity
 * by its own and its ancestors' factors and rolls element totals up into computed prices.
 * Serialize and Deserialize move the structure to and from ElementeJson as flat rows that repeat
 * the main position's data in each element.
 */
using belnetor.Sage100.Wawi.Belegsteuerung.Entities;
using belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.DataContainers;
using belnetor.Shared.Data;
using Newtonsoft.Json;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.Core.Data;
using ArtikelItem = Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.Helper
{
    /// <summary>
    /// Stellt Methoden zur Verfügung, um die Handelsstuecklisten (Haupt und Position) einzustellen.
    /// </summary>
    public static class HandelsstuecklistenHelper
    {
        /// <summary>
        /// Builds a MengenCalculator from the container's unit names, decimal places and conversion
        /// factors. CalculateMenge uses it only to derive the packaging quantity from the base
        /// quantity.
        /// </summary>
        public static MengenCalculator GetMengenCalculator(HandelsstuecklistenDataContainer hslContItem)
        {
            return new MengenCalculator(hslContItem.MengeBasiseinheit, hslContItem.MengeBasisNks, "unknown", default(decimal),
                       0, hslContItem.MengeHandeleinheit, hslContItem.UmrechnungsfaktorHandelME, hslContItem.MengeHandeleinheitNks,
                       hslContItem.MengeVerpackungseinheit, hslContItem.UmrechnungsfaktorVerpackungME, hslContItem.MengeVerpackungseinheitNks, Shared.FromSage.ArtikelMengenart.Artikelmengeart_Unbekannt);
        }

        /// <summary>
        /// Completes an element row that is already in hslContItem.Elemente, found by its KeyValue,
        /// then calculates its quantity and prices. A key with no match, or a row without an
        /// article number, leaves everything unchanged.
        /// </summary>
        public static void AfterInsertElement(Mandant mandant, HandelsstuecklistenDataContainer hslContItem, string keyvalue)
        {
            HandelsstuecklistenElementeDataContainer element = hslContItem.Elemente.FirstOrDefault(p => p.KeyValue == keyvalue);

            if (element == null) return;
            if (string.IsNullOrWhiteSpace(element.Artikelnummer)) return;

            // An element without a parent reference becomes a top-level component of the main
            // article. GetMengeBasisParent and RecalcPreisIntern rely on this reference to tell
            // top-level rows from nested ones.
            if (string.IsNullOrWhiteSpace(element.Stueckliste))
            {
                element.Stueckliste = hslContItem.Artikelnummer;
                element.StuecklisteAuspraegungID = hslContItem.AuspraegungID;
            }

            // Variant text and article master data are copied only when found; otherwise the row
            // keeps what it already held.
            VariantenAnzeigeTexteItem variantenAnzeigeTexte = mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(element.AuspraegungID, mandant.Id);
            if (variantenAnzeigeTexte != null) element.AuspraegungText = variantenAnzeigeTexte.AuspraegungTextValue;

            ArtikelItem artikelItemNew = mandant.MainDevice.Entities.Artikel.GetItem(element.Artikelnummer, mandant.Id);
            if (artikelItemNew != null)
            {
                element.Bezeichnung1 = artikelItemNew.Bezeichnung1;
                element.Bezeichnung2 = artikelItemNew.Bezeichnung2;

                // Preiseinheit taken from the article sets the price divisor later used in
                // RecalcElementPreis.
                element.MengeBasiseinheit = artikelItemNew.BasismengeneinheitValue;
                element.EinzelpreisNks = artikelItemNew.DezimalstellenPreis;
                element.MengeBasisNks = artikelItemNew.DezimalstellenBasisValue;
                element.Preiseinheit = artikelItemNew.PreiseinheitVKValue;
            }

            // New rows start with factor 1 and price 0, so their quantity equals the parent
            // quantity and their totals stay zero until a price is entered.
            element.MengeFaktor = 1;
            element.Einzelpreis = 0;
            // The new row is itself in Elemente, so Max includes its own current value and never
            // sees an empty list. With sort values 1, 2, 3 and 0 on the new row, it gets 4.
            element.Sortierung = hslContItem.Elemente.Max(p => p.Sortierung) + 1;
            element.Uebernehmen = true;
            element.Einfuegen = true;

            // Quantity must come first, because the price totals multiply by the MengeBasis and
            // MengeBasisBerechnet set here. The false flag marks the new row's price as not
            // manual. Only this row is priced; the main container's computed price is not summed
            // again.
            RecalcElementMengeIntern(mandant, hslContItem, element);
            RecalcElementPreis(mandant, hslContItem, element, false);
        }

        /// <summary>
        /// The order matters: the unit step sets the main MengeBasis and Menge that the element
        /// quantities read, and the element quantities feed the price totals.
        /// </summary>
        public static void Calculate(Mandant mandant, HandelsstuecklistenDataContainer hslContItem)
        {
            ChangeMengeneinheit(mandant, hslContItem);
            RecalcElementMenge(mandant, hslContItem);
            RecalcPreis(mandant, hslContItem);
        }

        /// <summary>
        /// Derives the quantity type from the entered unit name, then converts quantity and unit
        /// price. The previous type is kept so CalculateEinzelpreis can convert the price from the
        /// unit it was entered in.
        /// </summary>
        private static void ChangeMengeneinheit(Mandant mandant, HandelsstuecklistenDataContainer hslContItem)
        {
            short oldMengenart = hslContItem.Mengenart;
            // Raw values 0, 1 and 2 are set when the name matches the base, trade or packaging
            // unit. The type stays unchanged if the name matches neither of the other two units,
            // or if the current type is outside these three cases. When two unit names are equal,
            // the order of the checks decides: starting from the base unit, a name equal to both
            // trade and packaging unit yields 2.
            switch ((ArtikelMengenart)hslContItem.Mengenart)
            {
                case ArtikelMengenart.Artikelmengeart_Basiseinheit:
                    if (hslContItem.Mengeneinheit == hslContItem.MengeVerpackungseinheit) hslContItem.Mengenart = 2;
                    else if (hslContItem.Mengeneinheit == hslContItem.MengeHandeleinheit) hslContItem.Mengenart = 1;
                    break;
                case ArtikelMengenart.Artikelmengeart_Handelseinheit:
                    if (hslContItem.Mengeneinheit == hslContItem.MengeVerpackungseinheit) hslContItem.Mengenart = 2;
                    else if (hslContItem.Mengeneinheit == hslContItem.MengeBasiseinheit) hslContItem.Mengenart = 0;
                    break;
                case ArtikelMengenart.Artikelmengeart_Verpackungseinheit:
                    if (hslContItem.Mengeneinheit == hslContItem.MengeHandeleinheit) hslContItem.Mengenart = 1;
                    else if (hslContItem.Mengeneinheit == hslContItem.MengeBasiseinheit) hslContItem.Mengenart = 0;
                    break;
            }

            // Menge itself is not converted, so after a switch the entered number is read in the
            // new unit. For example, 3 in pieces switched to cartons becomes 3 cartons, and the
            // base quantity follows.
            CalculateMenge(mandant, hslContItem);
            CalculateEinzelpreis(mandant, hslContItem, oldMengenart);
        }

        /// <summary>
        /// Berechnet die Mengen in der Haupt-Container
        /// </summary>
        private static void CalculateMenge(Mandant mandant, HandelsstuecklistenDataContainer hslContItem)
        {
            // Mengen-Calculator instanzieren.
            MengenCalculator mengenCalculator = GetMengenCalculator(hslContItem);

            // Teilweise wird diese Information an nicht vorhandene Stellen spezifiziert. 
            // Es wird immer die Verpackungseinheit genommen und somit das Ergebnis für alle Spalten eingestellt.
            // Das ist hier bewusst anderst gelöst worden.
            ArtikelMengenProEinheit artikelmenge = ArtikelMengen.Calculate(
                (MengenArt)hslContItem.Mengenart,
                hslContItem.Menge,
                hslContItem.MengeBasisNks,
                hslContItem.UmrechnungsfaktorHandelME,
                hslContItem.MengeHandeleinheitNks,
                hslContItem.UmrechnungsfaktorVerpackungME,
                hslContItem.MengeVerpackungseinheitNks,
                -1);

            // Menge receives the quantity in the selected unit, while MengeBasis and MengeHandel
            // come from ArtikelMengen.Calculate. MengeVerpackung is recomputed from the base
            // quantity through the MengenCalculator in each case. A type outside the three cases
            // leaves all quantities as they were.
            switch ((ArtikelMengenart)hslContItem.Mengenart)
            {
                case ArtikelMengenart.Artikelmengeart_Basiseinheit:
                    hslContItem.Menge = artikelmenge.MengeBasis;
                    hslContItem.MengeBasis = artikelmenge.MengeBasis;
                    hslContItem.MengeHandel = artikelmenge.MengeHandel;
                    hslContItem.MengeVerpackung = mengenCalculator.GetMenge(artikelmenge.MengeBasis, Shared.FromSage.ArtikelMengenart.Artikelmengeart_Verpackungseinheit, true);
                    break;
                case ArtikelMengenart.Artikelmengeart_Handelseinheit:
                    hslContItem.Menge = artikelmenge.MengeHandel;
                    hslContItem.MengeBasis = artikelmenge.MengeBasis;
                    hslContItem.MengeHandel = artikelmenge.MengeHandel;
                    hslContItem.MengeVerpackung = mengenCalculator.GetMenge(artikelmenge.MengeBasis, Shared.FromSage.ArtikelMengenart.Artikelmengeart_Verpackungseinheit, true);
                    break;
                case ArtikelMengenart.Artikelmengeart_Verpackungseinheit:
                    hslContItem.Menge = artikelmenge.MengeVerpackung;
                    hslContItem.MengeBasis = artikelmenge.MengeBasis;
                    hslContItem.MengeHandel = artikelmenge.MengeHandel;
                    hslContItem.MengeVerpackung = mengenCalculator.GetMenge(artikelmenge.MengeBasis, Shared.FromSage.ArtikelMengenart.Artikelmengeart_Verpackungseinheit, true);
                    break;
            }
        }

        /// <summary>
        /// Converts the unit price from the unit of previousMengenart into all three units, then
        /// stores the one for the current unit. Base and trade unit are linked through the trade
        /// factor, and trade and packaging unit through the packaging factor.
        /// </summary>
        private static void CalculateEinzelpreis(Mandant mandant, HandelsstuecklistenDataContainer hslContItem, short previousMengenart)
        {
            // These stay zero when previousMengenart is none of the three cases, so a valid
            // current type then sets Einzelpreis to 0.
            decimal basispreis = 0;
            decimal handelspreis = 0;
            decimal verpackungspreis = 0;

            // Computiere die anderen Einzelpreise auf basis des letzten

            switch ((ArtikelMengenart)previousMengenart)
            {
                // Conversion between base and packaging price passes through the trade price in
                // both directions, so both factors apply in sequence.
                case ArtikelMengenart.Artikelmengeart_Basiseinheit:
                    basispreis = hslContItem.Einzelpreis;
                    handelspreis = ArtikelMengen.Transform(basispreis, hslContItem.UmrechnungsfaktorHandelME, true, 6);
                    verpackungspreis = ArtikelMengen.Transform(handelspreis, hslContItem.UmrechnungsfaktorVerpackungME, true, 6);
                    break;
                case ArtikelMengenart.Artikelmengeart_Handelseinheit:
                    handelspreis = hslContItem.Einzelpreis;
                    basispreis = ArtikelMengen.Transform(handelspreis, hslContItem.UmrechnungsfaktorHandelME, false, 6);
                    verpackungspreis = ArtikelMengen.Transform(handelspreis, hslContItem.UmrechnungsfaktorVerpackungME, true, 6);
                    break;
                case ArtikelMengenart.Artikelmengeart_Verpackungseinheit:
                    verpackungspreis = hslContItem.Einzelpreis;
                    handelspreis = ArtikelMengen.Transform(verpackungspreis, hslContItem.UmrechnungsfaktorVerpackungME, false, 6);
                    basispreis = ArtikelMengen.Transform(handelspreis, hslContItem.UmrechnungsfaktorHandelME, false, 6);
                    break;
            }

            // Rounding uses the larger of the home currency's decimal places and the position's
            // EinzelpreisNks; with 2 and 4, the price is rounded to 4 places.
            short nks = mandant.WaehrungsManager.GetEigenwaehrung(-1).Nachkommastellen;
            if (nks < hslContItem.EinzelpreisNks) nks = hslContItem.EinzelpreisNks;

            switch ((ArtikelMengenart)hslContItem.Mengenart)
            {
                case ArtikelMengenart.Artikelmengeart_Basiseinheit:
                    hslContItem.Einzelpreis = basispreis.Round(nks);
                    break;
                case ArtikelMengenart.Artikelmengeart_Handelseinheit:
                    hslContItem.Einzelpreis = handelspreis.Round(nks);
                    break;
                case ArtikelMengenart.Artikelmengeart_Verpackungseinheit:
                    hslContItem.Einzelpreis = verpackungspreis.Round(nks);
                    break;
            }
        }

        /// <summary>
        /// Recomputes the base quantities of all elements from the current main quantities, so it
        /// must run after the main MengeBasis or Menge change.
        /// </summary>
        public static void RecalcElementMenge(Mandant mandant, HandelsstuecklistenDataContainer hslContItem)
        {
            hslContItem.Elemente.ForEach(p => RecalcElementMengeIntern(mandant, hslContItem, p));
        }

        /// <summary>
        /// MengeBasis scales the element by the whole position quantity, and MengeBasisBerechnet by
        /// the base quantity of one unit of the position. Example: main Menge 2 and MengeBasis 24
        /// give 12 per unit, so a top-level element with factor 3 gets 72 and 36. A Menge of zero
        /// makes the decimal division throw a DivideByZeroException.
        /// </summary>
        private static void RecalcElementMengeIntern(Mandant mandant, HandelsstuecklistenDataContainer hslContItem, HandelsstuecklistenElementeDataContainer elementContItem)
        {
            elementContItem.MengeBasis = elementContItem.MengeFaktor * GetMengeBasisParent(mandant, hslContItem, elementContItem, hslContItem.MengeBasis);
            elementContItem.MengeBasisBerechnet = elementContItem.MengeFaktor * GetMengeBasisParent(mandant, hslContItem, elementContItem, (hslContItem.MengeBasis / hslContItem.Menge));
        }

        /// <summary>
        /// Uses each element's own IstEinzelpreisManuell flag, so the flags are kept through the
        /// recalculation.
        /// </summary>
        public static void RecalcPreis(Mandant mandant, HandelsstuecklistenDataContainer hslContItem)
        {
            // Berechne die Einzelpreise der Elemente und summiere die den Hauptartikel
            hslContItem.Elemente.ForEach(p => RecalcElementPreis(mandant, hslContItem, p));
            RecalcPreisIntern(mandant, hslContItem);
        }

        /// <summary>
        /// Overwrites the manual-price flag of each element with einzelpreisManuell.
        /// </summary>
        public static void RecalcPreis(Mandant mandant, HandelsstuecklistenDataContainer hslContItem, bool einzelpreisManuell)
        {
            // Berechne die Einzelpreise der Elemente und summiere die den Hauptartikel
            hslContItem.Elemente.ForEach(p => RecalcElementPreis(mandant, hslContItem, p, einzelpreisManuell));
            RecalcPreisIntern(mandant, hslContItem);
        }

        /// <summary>
        /// Rolls the computed element totals up into EinzelpreisBerechnet values. It reads
        /// GesamtpreisBerechnet, so RecalcElementPreis must have run for the elements first.
        /// </summary>
        private static void RecalcPreisIntern(Mandant mandant, HandelsstuecklistenDataContainer hslContItem)
        {
            decimal einzelpreisberechnet = 0;
            foreach (HandelsstuecklistenElementeDataContainer elementContItem in hslContItem.Elemente.OrderBy(p => p.StuecklistenTyp))
            {
                // A row of type 2 gets the sum of GesamtpreisBerechnet over its direct children,
                // meaning rows whose parent reference matches its article and variant; its own
                // total is not included. Example: children at 5.00 and 7.50 give 12.50. Other rows
                // take their own GesamtpreisBerechnet.
                if (elementContItem.StuecklistenTyp == 2)
                {
                    einzelpreisberechnet = 0;
                    hslContItem.Elemente.Where(p => p.Stueckliste == elementContItem.Artikelnummer && p.StuecklisteAuspraegungID == elementContItem.AuspraegungID).ForEach(p =>
                    {
                        einzelpreisberechnet += p.GesamtpreisBerechnet;

                    });
                    elementContItem.EinzelpreisBerechnet = einzelpreisberechnet;

                }
                else
                {
                    elementContItem.EinzelpreisBerechnet = elementContItem.GesamtpreisBerechnet;
                }
            }

            // The main computed price sums EinzelpreisBerechnet over the top-level rows only, and
            // children of a sub-list count through it. Example: a sub-list at 12.50 plus a plain
            // element at 3.00 gives 15.50.
            einzelpreisberechnet = 0;
            hslContItem.Elemente.Where(p => p.Stueckliste == hslContItem.Artikelnummer && p.StuecklisteAuspraegungID == hslContItem.AuspraegungID).ForEach(p =>
            {
                einzelpreisberechnet += p.EinzelpreisBerechnet;

            });
            hslContItem.EinzelpreisBerechnet = einzelpreisberechnet;
            // The main container is flagged manual after each roll-up, regardless of the elements'
            // flags.
            hslContItem.IstEinzelpreisManuell = true;
        }

        private static void RecalcElementPreis(Mandant mandant, HandelsstuecklistenDataContainer hslContItem, HandelsstuecklistenElementeDataContainer elementContItem)
        {
            RecalcElementPreis(mandant, hslContItem, elementContItem, elementContItem.IstEinzelpreisManuell);
        }

        /// <summary>
        /// Both totals use the price per price unit, with a divisor of 10 to the power Preiseinheit
        /// minus 1: Preiseinheit 1 divides by 1, and 3 divides by 100. Example: Einzelpreis 250,
        /// Preiseinheit 3 and MengeBasis 4 give 10. Gesamtpreis uses MengeBasis;
        /// GesamtpreisBerechnet uses the per-unit MengeBasisBerechnet.
        /// </summary>
        private static void RecalcElementPreis(Mandant mandant, HandelsstuecklistenDataContainer hslContItem, HandelsstuecklistenElementeDataContainer elementContItem, bool einzelpreisManuell)
        {
            elementContItem.Gesamtpreis = (elementContItem.Einzelpreis / (decimal)System.Math.Pow(10, elementContItem.Preiseinheit - 1)) * elementContItem.MengeBasis;
            elementContItem.GesamtpreisBerechnet = (elementContItem.Einzelpreis / (decimal)System.Math.Pow(10, elementContItem.Preiseinheit - 1)) * elementContItem.MengeBasisBerechnet;
            elementContItem.IstEinzelpreisManuell = einzelpreisManuell;
        }

        /// <summary>
        /// Die Menge wird gegebenenfalls angepasst, indem mit der darüberliegenden Ebenen multipliziert wird.
        /// </summary>
        private static decimal GetMengeBasisParent(Mandant mandant, HandelsstuecklistenDataContainer hslContItem, HandelsstuecklistenElementeDataContainer elementContItem, decimal mengeBasisHaupt)
        {
            // Returns mengeBasisHaupt times the MengeFaktor of each ancestor element, walking up
            // through Stueckliste and StuecklisteAuspraegungID until the parent is not a row of
            // Elemente. Example: main base quantity 10, sub-list factor 2 and child factor 3 give
            // 20 for the child here, so 60 in RecalcElementMengeIntern. The references must not
            // form a cycle, because the recursion ends only at a row with no parent among the
            // elements.
            decimal mengeBasis = mengeBasisHaupt;
            // Artikelnummer in der Händelsstückliste vorhanden.
            if (hslContItem.Elemente.Any(p => p.Artikelnummer == elementContItem.Stueckliste && p.AuspraegungID == elementContItem.StuecklisteAuspraegungID))
            {
                HandelsstuecklistenElementeDataContainer elementContItemParent = hslContItem.Elemente.FirstOrDefault(p => p.Artikelnummer == elementContItem.Stueckliste && p.AuspraegungID == elementContItem.StuecklisteAuspraegungID);

                // Menge erneut anpassen.
                if (elementContItemParent != null) mengeBasis = elementContItemParent.MengeFaktor;
                mengeBasis *= GetMengeBasisParent(mandant, hslContItem, elementContItemParent, mengeBasisHaupt);
            }
            return mengeBasis;
        }

        /// <summary>
        /// Joins parent article, parent variant, article and variant with "::" and Base64-encodes
        /// the result. The same article under two different parents therefore gets two different
        /// keys.
        /// </summary>
        public static string GetKeyValue(string stueckliste, int stuecklisteAuspraegungID, string artikelnummer, int auspraegungID)
        {
            return StringExtensions.Base64Encode(string.Format("{0}::{1}::{2}::{3}", stueckliste, stuecklisteAuspraegungID, artikelnummer, auspraegungID));
        }

        /// <summary>
        /// Parses ElementeJson into flat rows and appends them to Elemente of the same container.
        /// The list is not cleared, so calling this twice adds each element twice.
        /// </summary>
        public static HandelsstuecklistenDataContainer Deserialize(HandelsstuecklistenDataContainer hslContItem)
        {
            List<HandelsstuecklistenElementItem> handelsstuecklisteElementeList = JsonConvert.DeserializeObject<List<HandelsstuecklistenElementItem>>(hslContItem.ElementeJson);
            hslContItem = MergeItemToContainer(hslContItem, handelsstuecklisteElementeList);
            return hslContItem;
        }

        /// <summary>
        /// Writes all elements as flat rows to ElementeJson. With no elements, the JSON is an empty
        /// array and none of the main position's data is stored.
        /// </summary>
        public static HandelsstuecklistenDataContainer Serialize(HandelsstuecklistenDataContainer hslContItem)
        {
            List<HandelsstuecklistenElementItem> handelsstuecklisteElementeList = MergeContainerToItem(hslContItem);
            hslContItem.ElementeJson = JsonConvert.SerializeObject(handelsstuecklisteElementeList);
            return hslContItem;
        }

        /// <summary>
        /// Each flat row carries the main position's data, so the header fields are overwritten
        /// once per row and the last row wins; an empty list leaves them untouched. The main
        /// Artikelnummer and AuspraegungID are not read from the rows, nor are KeyValue or the
        /// computed element values, so these keep whatever the container held.
        /// </summary>
        public static HandelsstuecklistenDataContainer MergeItemToContainer(HandelsstuecklistenDataContainer hslContItem, List<HandelsstuecklistenElementItem> handelsstuecklisteElementeList)
        {
            if (hslContItem == null) hslContItem = new HandelsstuecklistenDataContainer();

            foreach (HandelsstuecklistenElementItem elementItem in handelsstuecklisteElementeList)
            {
                hslContItem.BelID = elementItem.BelID;
                hslContItem.BelPosID = elementItem.BelPosID;
                hslContItem.Bezeichnung1 = elementItem.PosBezeichnung1;
                hslContItem.Bezeichnung2 = elementItem.PosBezeichnung2;
                hslContItem.Menge = elementItem.PosMenge;
                hslContItem.Mengeneinheit = elementItem.PosMengeneinheit;
                hslContItem.MengeNks = elementItem.PosMengeNks;
                hslContItem.MengeBasis = elementItem.PosMengeBasis;
                hslContItem.MengeBasiseinheit = elementItem.PosMengeBasiseinheit;
                hslContItem.MengeHandeleinheit = elementItem.PosMengeHandeleinheit;
                hslContItem.MengeHandeleinheitNks = elementItem.PosMengeHandelNks;
                hslContItem.UmrechnungsfaktorHandelME = elementItem.PosUmrechnungsfaktorHandelME;
                hslContItem.MengeVerpackungseinheit = elementItem.PosMengeVerpackungseinheit;
                hslContItem.MengeVerpackungseinheitNks = elementItem.PosMengeVerpackungNks;
                hslContItem.UmrechnungsfaktorVerpackungME = elementItem.PosUmrechnungsfaktorVerpackungsME;
                hslContItem.MengeBasisNks = elementItem.PosMengeBasisNks;
                // The cast carries the numeric enum value over unchanged.
                hslContItem.Mengenart = (short)elementItem.PosMengenart;
                hslContItem.Einzelpreis = elementItem.PosEinzelpreis;
                hslContItem.EinzelpreisBerechnet = elementItem.PosEinzelpreisBerechnet;
                hslContItem.EinzelpreisNks = elementItem.PosEinzelpreisNks;
                hslContItem.IstEinzelpreisManuell = elementItem.PosIstEinzelpreisManuell;

                HandelsstuecklistenElementeDataContainer elementContItem = new HandelsstuecklistenElementeDataContainer()
                {
                    Stueckliste = elementItem.Stueckliste,
                    StuecklisteAuspraegungID = elementItem.StuecklisteAuspraegungID,
                    Artikelnummer = elementItem.Artikelnummer,
                    AuspraegungID = elementItem.AuspraegungID,
                    Bezeichnung1 = elementItem.Bezeichnung1,
                    Bezeichnung2 = elementItem.Bezeichnung2,
                    AuspraegungText = elementItem.AuspraegungText,
                    BelPosStID = elementItem.BelPosStID,
                    Referenz = elementItem.Referenz,
                    Einzelpreis = elementItem.Einzelpreis,
                    IstEinzelpreisManuell = elementItem.IstEinzelpreisManuell,
                    EinzelpreisNks = elementItem.EinzelpreisNks,
                    Gesamtpreis = elementItem.Gesamtpreis,
                    GesamtpreisInternEW = elementItem.GesamtpreisInternEW,
                    MengeFaktor = elementItem.MengeFaktor,
                    MengeBasis = elementItem.MengeBasis,
                    MengeBasiseinheit = elementItem.MengeBasiseinheit,
                    MengeBasisNks = elementItem.MengeBasisNks,
                    Preiseinheit = elementItem.Preiseinheit,
                    Sortierung = elementItem.Sortierung,
                    Uebernehmen = elementItem.Uebernehmen,
                    StuecklistenTyp = (short)elementItem.StuecklistenTyp
                };
                hslContItem.Elemente.Add(elementContItem);
            }
            return hslContItem;
        }

        /// <summary>
        /// Produces one row per element, in the order of Elemente, with the main position's fields
        /// repeated in each row.
        /// </summary>
        public static List<HandelsstuecklistenElementItem> MergeContainerToItem(HandelsstuecklistenDataContainer hslContItem)
        {
            List<HandelsstuecklistenElementItem> handelsstuecklisteElementeList = new List<HandelsstuecklistenElementItem>();
            foreach(HandelsstuecklistenElementeDataContainer elementContItem in hslContItem.Elemente)
            {
                HandelsstuecklistenElementItem elementItem = new HandelsstuecklistenElementItem()
                {
                    // Hauptartikel
                    BelID = hslContItem.BelID,
                    BelPosID = hslContItem.BelPosID,
                    BelPosStID = elementContItem.BelPosStID,
                    Referenz = elementContItem.Referenz,
                    PosArtikelnummer = hslContItem.Artikelnummer,
                    PosAuspraegungID = hslContItem.AuspraegungID,
                    PosBezeichnung1 = hslContItem.Bezeichnung1,
                    PosBezeichnung2 = hslContItem.Bezeichnung2,
                    PosMenge = hslContItem.Menge,
                    PosMengeneinheit = hslContItem.Mengeneinheit,
                    PosMengeNks = hslContItem.MengeNks,
                    PosMengeBasis = hslContItem.MengeBasis,
                    PosMengeBasiseinheit = hslContItem.MengeBasiseinheit,
                    PosMengeBasisNks = hslContItem.MengeBasisNks,
                    PosMengeHandeleinheit = hslContItem.MengeHandeleinheit,
                    PosMengeHandelNks = hslContItem.MengeHandeleinheitNks,
                    PosUmrechnungsfaktorHandelME = hslContItem.UmrechnungsfaktorHandelME,
                    PosMengeVerpackungseinheit = hslContItem.MengeVerpackungseinheit,
                    PosMengeVerpackungNks = hslContItem.MengeVerpackungseinheitNks,
                    PosUmrechnungsfaktorVerpackungsME = hslContItem.UmrechnungsfaktorVerpackungME,
                    PosMengenart = (ArtikelMengenart)hslContItem.Mengenart,
                    PosEinzelpreis = hslContItem.Einzelpreis,
                    PosEinzelpreisBerechnet = hslContItem.EinzelpreisBerechnet,
                    PosEinzelpreisNks = hslContItem.EinzelpreisNks,
                    PosIstEinzelpreisManuell = hslContItem.IstEinzelpreisManuell,
                    // Element / Unterartikel
                    Stueckliste = elementContItem.Stueckliste,
                    StuecklisteAuspraegungID = elementContItem.StuecklisteAuspraegungID,
                    Artikelnummer = elementContItem.Artikelnummer,
                    Bezeichnung1 = elementContItem.Bezeichnung1,
                    Bezeichnung2 = elementContItem.Bezeichnung2,
                    AuspraegungID = elementContItem.AuspraegungID,
                    AuspraegungText = elementContItem.AuspraegungText,
                    Einzelpreis = elementContItem.Einzelpreis,
                    IstEinzelpreisManuell = elementContItem.IstEinzelpreisManuell,
                    EinzelpreisNks = elementContItem.EinzelpreisNks,
                    Gesamtpreis = elementContItem.Gesamtpreis,
                    GesamtpreisInternEW = elementContItem.GesamtpreisInternEW,
                    MengeFaktor = elementContItem.MengeFaktor,
                    MengeBasis = elementContItem.MengeBasis,
                    MengeBasiseinheit = elementContItem.MengeBasiseinheit,
                    MengeBasisNks = elementContItem.MengeBasisNks,
                    Preiseinheit = elementContItem.Preiseinheit,
                    Sortierung = elementContItem.Sortierung,
                    Uebernehmen = elementContItem.Uebernehmen,
                    StuecklistenTyp = (Stuecklistentyp)elementContItem.StuecklistenTyp
                };
                handelsstuecklisteElementeList.Add(elementItem);
            }
            return handelsstuecklisteElementeList;
        }
    }
}
