/*
 * Captures the components of each selected trade bill-of-materials position as JSON on that
 * position, and later applies an edited copy of the JSON back to the position's component lists.
 * Prepare walks the selected Handel positions, flattens each nested component tree depth-first
 * into _stuecklistenElemente, and stores the serialized list in the position property
 * abaErwBelegStrgHSLElementeJson. Execute reads that JSON back into the same field one position at
 * a time. It restores the position's quantity and price, then adds, removes and updates components
 * before recalculating the position and the document. The two static methods copy that property
 * between a position and a DataContainer, one in each direction.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Wawi.Belegsteuerung.Entities;
using Newtonsoft.Json;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Belegsteuerung.BusinessLogic
{
    /// <summary>
    /// Business-Logik für HandelsstuecklistenManager.
    /// </summary>
    public class HandelsstuecklistenManager
    {
        private Mandant _mandant;
        /// <summary>
        /// Shared working list. Prepare refills it per position and Execute replaces it per
        /// position. AddStueckliste, RemoveStueckliste and CalculateStueckliste read whatever
        /// Execute last stored here, so they only make sense after that assignment.
        /// </summary>
        private List<HandelsstuecklistenElementItem> _stuecklistenElemente;

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="mandant">Mandanten-Objekt</param>
        public HandelsstuecklistenManager(Mandant mandant)
        {
            _mandant = mandant;

            // Starts empty so the field is not null before Prepare or Execute first assigns it.
            _stuecklistenElemente = new List<HandelsstuecklistenElementItem>();
        }

        /// <summary>
        /// Vorbereiten Beleg - Stückliste einlesen
        /// </summary>
        /// <param name="beleg"></param>
        public void Prepare(Beleg beleg)
        {
            // Only article, free-text and wage positions are considered; other position types
            // never receive or use the JSON.
            var positions = beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel ||
                                                        p.Positionstyp == Positionstyp.Freitext ||
                                                        p.Positionstyp == Positionstyp.Lohn);
            foreach (BelegPosition position in positions)
            {
                // A position is skipped when its bag flag IsSelected is 0; any other value counts
                // as selected.
                if (position.Bag.ShortValues["IsSelected"] == 0)
                    continue;

                if (position.Stuecklistentyp != Stuecklistentyp.Handel)
                    continue;

                // Stueckliste initialisieren
                _stuecklistenElemente = new List<HandelsstuecklistenElementItem>();
                // The position's own article number and variant handle become the parent keys of
                // the top-level elements, and AddStueckliste later matches on exactly these two
                // values.
                PrepareStuecklistenElemente(position, position.Stueckliste, position.Artikelnummer, position.AuspraegungsHandle);
                string serializeStuecklistenElemente = JsonConvert.SerializeObject(_stuecklistenElemente);
                // Overwrites any JSON already on the position, so calling Prepare again discards
                // the elements stored before.
                position.GARRITIXProperties.StringValues["abaErwBelegStrgHSLElementeJson"] = serializeStuecklistenElemente;
            }
        }

        /// <summary>
        /// Vorbereiten Beleg - Stückliste einlesen
        /// </summary>
        /// <param name="position"></param>
        /// <param name="belegStueckliste"></param>
        private void PrepareStuecklistenElemente(BelegPosition position, BelegStuecklisteCollection belegStueckliste, string stueckliste, int stuecklisteAuspraegungID)
        {
            foreach (BelegStueckliste bs in belegStueckliste)
            {
                // Display text for the component's variant handle, used only to fill
                // AuspraegungText.
                VariantenAnzeigeTexteItem texteItem = _mandant.MainDevice.Entities.VariantenAnzeigeTexte.GetItem(bs.AuspraegungsHandle, _mandant.Id);

                // Each element repeats the owning position's quantity, unit and price fields (the
                // Pos values) next to the component's own values, so any single element is enough
                // for Execute to restore the position.
                var elementItem = new HandelsstuecklistenElementItem
                {
                    BelID = bs.BelegHandle,
                    BelPosID = bs.PositionsHandle,
                    BelPosStID = bs.Handle,
                    Referenz = bs.Referenz,

                    PosArtikelnummer = position.Artikelnummer,
                    PosAuspraegungID = position.AuspraegungsHandle,
                    PosBezeichnung1 = position.Bezeichnung1,
                    PosBezeichnung2 = position.Bezeichnung2,

                    PosMenge = position.Menge,
                    PosMengeneinheit = position.Mengeneinheit,
                    PosMengeNks = position.MengeHandelNks,
                    PosMengeBasis = position.MengeBasis,
                    PosMengeBasiseinheit = position.BasisMengeneinheit,
                    PosMengeHandeleinheit = position.HandelMengeneinheit,
                    PosMengeHandelNks = position.MengeHandelNks,

                    PosUmrechnungsfaktorHandelME = position.UmrechnungsfaktorHandelME,
                    PosMengeVerpackungseinheit = position.VKVerpackungsMengeneinheit,
                    PosMengeVerpackungNks = position.VKMengeVerpackungNks,
                    PosUmrechnungsfaktorVerpackungsME = position.VKUmrechnungsfaktorVerpackungsME,
                    PosMengeBasisNks = position.MengeBasisNks,
                    PosMengenart = position.Mengenart,
                    PosEinzelpreis = position.Einzelpreis,
                    PosEinzelpreisBerechnet = position.Einzelpreis,
                    PosEinzelpreisNks = position.EinzelpreisNks,
                    PosIstEinzelpreisManuell = position.IstEinzelpreisManuell,

                    Stueckliste = stueckliste,
                    StuecklisteAuspraegungID = stuecklisteAuspraegungID,

                    Artikelnummer = bs.Artikelnummer,
                    Bezeichnung1 = bs.Bezeichnung1,
                    Bezeichnung2 = bs.Bezeichnung2,
                    AuspraegungID = bs.AuspraegungsHandle,
                    AuspraegungText = texteItem.AuspraegungTextValue,

                    Einzelpreis = bs.Einzelpreis,
                    IstEinzelpreisManuell = bs.IstEinzelpreisManuell,
                    EinzelpreisNks = bs.EinzelpreisNks,
                    Gesamtpreis = bs.Gesamtpreis,
                    GesamtpreisInternEW = bs.GesamtpreisInternEW,
                    MengeFaktor = bs.MengeFaktor,
                    MengeBasis = bs.MengeBasis,
                    MengeBasiseinheit = bs.MengeneinheitBasis,
                    MengeBasisNks = bs.MengeBasisNks,
                    Preiseinheit = bs.Preiseinheit,
                    Sortierung = bs.Sortierung,
                    StuecklistenTyp = bs.Stuecklistentyp
                };
                // The element is added before recursing, so the list is in depth-first pre-order.
                // For A containing B (a trade list with C) and D, the order is B, C, D, with C
                // carrying Stueckliste = B and the other two Stueckliste = A.
                _stuecklistenElemente.Add(elementItem);

                if (bs.Stuecklistentyp != Stuecklistentyp.Handel)
                    continue;

                // Nested trade lists recurse with the component as the new parent key; components
                // of other types are recorded but not descended into.
                PrepareStuecklistenElemente(position, bs.Stuecklisten, bs.Artikelnummer, bs.AuspraegungsHandle);
            }
        }

        /// <summary>
        /// Ausführen
        /// </summary>
        /// <param name="beleg"></param>
        public void Execute(Beleg beleg)
        {
            var positions = beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel ||
                                                        p.Positionstyp == Positionstyp.Freitext ||
                                                        p.Positionstyp == Positionstyp.Lohn);
            foreach (BelegPosition position in positions)
            {
                if (position.Bag.ShortValues["IsSelected"] == 0)
                    continue;

                if (position.Stuecklistentyp != Stuecklistentyp.Handel)
                    continue;

                // Execute depends on Prepare, or the container copy, having stored this property.
                // Uebernehmen on each element is not set in this class and comes only from the
                // stored JSON.
                string serializeStuecklistenElemente = position.GARRITIXProperties.StringValues["abaErwBelegStrgHSLElementeJson"];
                _stuecklistenElemente = JsonConvert.DeserializeObject<List<HandelsstuecklistenElementItem>>(serializeStuecklistenElemente);
                // A JSON null gives a null list and an empty array gives no element; in both cases
                // the position is skipped unchanged. The first element is enough because every
                // element carries the same Pos values.
                HandelsstuecklistenElementItem stuecklistenElementItem = _stuecklistenElemente?.FirstOrDefault();
                if (stuecklistenElementItem == null)
                    continue;
                // Restores the position's quantity and price from the values captured when Prepare
                // ran.
                position.MengeBasis = stuecklistenElementItem.PosMengeBasis;
                position.Mengenart = stuecklistenElementItem.PosMengenart;
                position.Mengeneinheit = stuecklistenElementItem.PosMengeneinheit;
                position.RefreshMenge(true, 1);  // 1 = MengenSaetzeModus.VKME_TO_ALLE_SAETZE, sonst wird die UmrechnungFaktorHandelME mit 1 für die Preiskalkulation verwendet
                position.Einzelpreis = stuecklistenElementItem.PosEinzelpreis;
                position.IstEinzelpreisManuell = stuecklistenElementItem.PosIstEinzelpreisManuell;

                // Additions come first, then removals of elements marked not to keep, then value
                // updates on what remains. This order means newly added components also pass
                // through CalculateStueckliste.
                AddStueckliste(position, position.Stueckliste);
                RemoveStueckliste(position.Stueckliste, position.StuecklisteDeleted);
                CalculateStueckliste(position, position.Stueckliste);

                position.Calculate();
                // Menge muss nach den Berechnungen der StücklistenArtikel berechnet werden. 
                // Die Methode BelegPosition.Calculate() überschreibt die Mengenfelder aus den StücklistenArtikeln wenn strkFiMModus=1, da FiMModus=0 ist.
                position.RecalcMenge(_mandant, true);
                position.RefreshStatusmengen();
            }
            // The document is recalculated once, after all positions have been processed.
            beleg.Calculate(true);
        }

        /// <summary>
        /// Neue Artikel in der Stueckliste Hinzufuegen
        /// </summary>
        /// <param name="position"></param>
        /// <param name="belegStuecklisteCol"></param>
        private void AddStueckliste(BelegPosition position, BelegStuecklisteCollection belegStuecklisteCol)
        {
            // Only elements flagged Uebernehmen can be added.
            IEnumerable<HandelsstuecklistenElementItem> selectedElements = _stuecklistenElemente.Where(p => p.Uebernehmen);
            foreach (HandelsstuecklistenElementItem elementItem in selectedElements)
            {
                // Keeps only elements whose parent key equals this position's article and variant,
                // that is, top-level components. This method is called only with the position's
                // own list, so nested components are never added here.
                if (elementItem.Stueckliste != position.Artikelnummer || elementItem.StuecklisteAuspraegungID != position.AuspraegungsHandle)
                    continue;

                // A component already present with the same article number and variant is left as
                // it is, so repeated runs do not duplicate it.
                if (belegStuecklisteCol.Any(p => p.Artikelnummer == elementItem.Artikelnummer && p.AuspraegungsHandle == elementItem.AuspraegungID))
                    continue;

                // The new component is created from article, variant and base quantity, and then
                // factor and price are copied from the JSON element.
                BelegStueckliste belegStueckliste = position.InitializeStuecklistenelement(elementItem.Artikelnummer, elementItem.AuspraegungID, elementItem.MengeBasis);
                belegStueckliste.MengeFaktor = elementItem.MengeFaktor;
                belegStueckliste.Einzelpreis = elementItem.Einzelpreis;
                belegStueckliste.IstEinzelpreisManuell = elementItem.IstEinzelpreisManuell;
                belegStuecklisteCol.Add(belegStueckliste);
            }
        }

        /// <summary>
        /// Artikel aus der Stueckliste Löschen
        /// </summary>
        /// <param name="belegStuecklisteCol"></param>
        /// <param name="belegStuecklisteColDeleted"></param>
        private void RemoveStueckliste(BelegStuecklisteCollection belegStuecklisteCol, BelegStuecklisteCollection belegStuecklisteColDeleted)
        {
            foreach (BelegStueckliste belegStueckliste in belegStuecklisteCol)
            {
                // The lookup matches on article number and variant only, not on parent. The first
                // element with that pair therefore decides for every occurrence of the pair
                // anywhere in the tree.
                HandelsstuecklistenElementItem elementItem = _stuecklistenElemente.Find(p => p.Artikelnummer == belegStueckliste.Artikelnummer && p.AuspraegungID == belegStueckliste.AuspraegungsHandle);
                if (elementItem == null)
                    continue;

                // Components flagged not to keep are collected for removal; components that have
                // no element in the JSON stay.
                if (!elementItem.Uebernehmen)
                    belegStuecklisteColDeleted.Add(belegStueckliste);

                // Nested trade lists are walked with the same deleted collection, so nested and
                // top-level removals accumulate in one place.
                if (belegStueckliste.Stuecklistentyp == Stuecklistentyp.Handel)
                    RemoveStueckliste(belegStueckliste.Stuecklisten, belegStuecklisteColDeleted);
            }

            // Removal is deferred until after the loop so the collection is not changed while it
            // is being enumerated.
            belegStuecklisteColDeleted.ForEach(p => belegStuecklisteCol.Remove(p));
        }

        /// <summary>
        /// Artikel aus der Stueckliste Kalkulieren
        /// </summary>
        /// <param name="position"></param>
        /// <param name="belegStuecklisteCol"></param>
        private void CalculateStueckliste(BelegPosition position, BelegStuecklisteCollection belegStuecklisteCol)
        {
            foreach (BelegStueckliste belegStueckliste in belegStuecklisteCol)
            {
                // Uses the same article-and-variant lookup as RemoveStueckliste.
                HandelsstuecklistenElementItem elementItem = _stuecklistenElemente.Find(p => p.Artikelnummer == belegStueckliste.Artikelnummer && p.AuspraegungID == belegStueckliste.AuspraegungsHandle);
                if (elementItem == null)
                    continue;

                // Only elements marked to keep have their values written back, and each field is
                // assigned only when it differs.
                if (elementItem.Uebernehmen)
                {
                    if (elementItem.MengeBasis != belegStueckliste.MengeBasis)
                        belegStueckliste.MengeBasis = elementItem.MengeBasis;

                    if (elementItem.MengeFaktor != belegStueckliste.MengeFaktor)
                        belegStueckliste.MengeFaktor = elementItem.MengeFaktor;

                    // Gesamtpreis and the manual flag are copied only when the unit price differs,
                    // so a changed total with an unchanged unit price is not carried over.
                    if (elementItem.Einzelpreis != belegStueckliste.Einzelpreis)
                    {
                        belegStueckliste.Einzelpreis = elementItem.Einzelpreis;
                        belegStueckliste.Gesamtpreis = elementItem.Gesamtpreis;
                        belegStueckliste.IstEinzelpreisManuell = elementItem.IstEinzelpreisManuell;
                    }

                    if (elementItem.Preiseinheit != belegStueckliste.Preiseinheit)
                        belegStueckliste.Preiseinheit = elementItem.Preiseinheit;

                    if (elementItem.Sortierung != belegStueckliste.Sortierung)
                        belegStueckliste.Sortierung = elementItem.Sortierung;
                }

                // Recursion follows the element's recorded type, not the component's current type.
                if (elementItem.StuecklistenTyp == Stuecklistentyp.Handel)
                    CalculateStueckliste(position, belegStueckliste.Stuecklisten);
            }
        }

        /// <summary>
        /// Durch die Methode werden alle nicht registrierten GARRITIXProperiertie in das BelegPosition-Proxy-Objekt aufgenommen
        /// </summary>
        public static void BelegPositionProxyBelegPositionToContainerPosition(BelegPosition position, DataContainer dtoPosition)
        {
            // Copies the JSON only when the position has the property; otherwise the container
            // gets no such field.
            if(position.GARRITIXProperties.ExistParameter("abaErwBelegStrgHSLElementeJson"))
                dtoPosition.Fill("abaErwBelegStrgHSLElementeJson", position.GARRITIXProperties.StringValues["abaErwBelegStrgHSLElementeJson"]);
        }

        /// <summary>
        /// Durch die Methode werden alle nicht registrierten GARRITIXProperiertie in das BelegPosition-Objekt aufgenommen
        /// </summary>
        public static void BelegPositionProxyContainerPositionToBelegPosition(BelegPosition position, DataContainer dtoPosition)
        {
            // The field is written onto the position only when the container has it, so a missing
            // field leaves any JSON already on the position untouched.
            if(dtoPosition.ContainsField("abaErwBelegStrgHSLElementeJson"))
                position.GARRITIXProperties.StringValues["abaErwBelegStrgHSLElementeJson"] = Conversion.ToString(dtoPosition["abaErwBelegStrgHSLElementeJson"], false);
        }
    }
}
