/*
 * Builds and recalculates one row of a price-derivation grid for a document position: the
 * position's price, discounts, conditions, Beleg discounts and the margin and result rows. Rows
 * live in order in a PreisherkunftList and are grouped per position by a UUID that GetPositionUuid
 * stores in the position's Bag. Each Init method resets the row with Clear, fills its type, label
 * and amounts from the position, then calls RecalcAbzug and afterwards RecalcGesamtWert. Both
 * calls find their neighbours through GetPreviousItem. So the row must already sit in the list,
 * and Abzug must be known before the running totals are chained. Gesamt of each row is the
 * previous row's Gesamt minus its own Abzug, starting from the PosPreis row's total.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Data;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using belnetor.Sage100.Wawi.Konditionen.Properties;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Do = belnetor.Sage100.Wawi.Konditionen.Data.PreisherkunftData;

namespace belnetor.Sage100.Wawi.Konditionen.Preisherkunft
{
    /// <summary>
    /// Holds one grid row. Its calculations read other rows only through the list passed in, so
    /// index and predecessor lookups depend on where this instance sits in that list.
    /// </summary>
    public class PreisherkunftItem
    {
        /// <summary>
        /// Filled by the constructor and recreated by the Bag getter if it is ever null, so Bag
        /// never returns null.
        /// </summary>
        private ParameterBag _bag;
        /// <summary>
        /// Selects which of the parent document's three Rabatt/Rabatttext pairs a BelegRabatt row
        /// shows. The allowed range is 1 to 3, and Clear sets it to 0.
        /// </summary>
        public short BelegRabattIndex;
        /// <summary>
        /// Backing fields for BetragManuell and ProzentsatzManuell. Clear resets both to 0.
        /// </summary>
        private decimal _betragManuell;
        private decimal _prozentsatzManuell;
        /// <summary>
        /// Text and Gruppenkopf rows are skipped by GetPreviousItem, and RecalcAbzug leaves their
        /// Abzug untouched.
        /// </summary>
        public PreisherkunftPosTypes GridPosType;
        public PreisherkunftTemplateTypes TemplateTyp;

        public PreisherkunftItem()
        {
            _bag = new ParameterBag();
            TemplateTyp = PreisherkunftTemplateTypes.Standard;
            GridPosType = PreisherkunftPosTypes.None; //keine Belegposition
            Preisherkunft = PreisherkunftTyp.None;
        }

        public string CollectionKey { get; set; }

        public ParameterBag Bag
        {
            get
            {
                if (_bag == null)
                    _bag = new ParameterBag();

                return _bag;
            }
        }

        /// <summary>
        /// Groups rows by document position. GetPreviousItem stops at any earlier row whose value
        /// is non-empty and differs from this one, so rows of different positions never feed each
        /// other's amounts.
        /// </summary>
        public string BelegPositionUuid { get; set; }

        public string Bezeichnung;

        /// <summary>
        /// Stacking level for condition and Beleg discount rows. Consecutive condition rows of the
        /// same type on the same level share one basis. A value of 0 counts as having no level in
        /// LookupPrevEbene.
        /// </summary>
        public short Ebene;
        public decimal Prozentsatz;
        public decimal Betrag;

        /// <summary>
        /// The unit price RecalcGesamtWert multiplies by the position quantity for the PosPreis
        /// row. InitPosPreis sets it equal to Betrag.
        /// </summary>
        public decimal BetragManuell
        {
            get { return _betragManuell; }
            set { _betragManuell = value; }
        }

        /// <summary>
        /// The percentage RecalcAbzug actually applies. Prozentsatz is only the source value copied
        /// into it, and a condition whose Staffel quantity is not valid gets 0 here.
        /// </summary>
        public decimal ProzentsatzManuell
        {
            get { return _prozentsatzManuell; }
            set { _prozentsatzManuell = value; }
        }

        public decimal Abzug { get; set; } //Hinweis: der einzig gültige Wert um in die Berechnung zu gehen
        /// <summary>
        /// Running total after this row. RecalcGesamtWert sets it to the preceding row's Gesamt
        /// minus this row's Abzug, or to a computed value for the margin and result rows.
        /// </summary>
        public decimal Gesamt;
        public string Mengeneinheit;
        public int KonditionId { get; set; }
        public int BelegStaffelrabattId { get; set; }
        public decimal StaffelMenge { get; set; }


        public PreisherkunftTyp Preisherkunft { get; set; }





        /// <summary>
        /// Computes this row's Abzug from the Gesamt of an earlier row of the same position and
        /// ProzentsatzManuell, then rounds it with the currency. Price rows keep Abzug 0, and
        /// margin and result rows are forced to 0.
        /// </summary>
        public void RecalcAbzug(Waehrung waehrung, PreisherkunftList itemCollection)
        {
            try
            {
                if (GridPosType == PreisherkunftPosTypes.Text)
                    return;

                if (GridPosType == PreisherkunftPosTypes.Gruppenkopf)
                    return;

                //wenn keine Zeile mehr vorhanden ist, kann auch keine Berechnung stattfinden.
                PreisherkunftItem item = GetPreviousItem(itemCollection);
                // Without a preceding row of the same position there is no basis, so Abzug becomes
                // 0. This also happens when the row is not in the list yet.
                if (item == null)
                {
                    Abzug = 0;
                    return;
                }

                PreisherkunftItem prevSameItem = null;
                decimal basis = 0;
                decimal abzug = 0;

                switch (Preisherkunft)
                {
                    case PreisherkunftTyp.None:
                        break;
                    case PreisherkunftTyp.PosPreis:
                    case PreisherkunftTyp.PosBedarfsdeckerEinkauf:
                        break;
                    case PreisherkunftTyp.PosRabatt:
                        basis = item.Gesamt;
                        // Example: ProzentsatzManuell 10 and a preceding Gesamt of 250.00 give an
                        // abzug of 25.00.
                        abzug = ProzentsatzManuell * basis / 100;
                        break;
                    case PreisherkunftTyp.PosKonditionRechnungswirksam:
                    case PreisherkunftTyp.PosKonditionVerdeckt:
                    case PreisherkunftTyp.PosKonditionRechnungsUnwirksam:
                        // When the previous row is a condition of the same type, the walk below
                        // looks further back so that conditions on one level all use the same
                        // basis instead of compounding. If the walk finds no matching row, abzug
                        // stays 0.
                        if (item.Preisherkunft == Preisherkunft)  //gleicher Typ
                        {
                            prevSameItem = item;

                            // The loop ends without a basis when the walked row has no predecessor
                            // left.
                            while (prevSameItem.GetPreviousItem(itemCollection) != null)
                            {
                                prevSameItem = prevSameItem.GetPreviousItem(itemCollection);
                                if (prevSameItem == null)
                                    break;

                                // This test checks the immediately preceding row, not the walked
                                // row. Example: PosPreis Gesamt 100, condition A (Ebene 1) 10%
                                // with Gesamt 90, then this row at Ebene 2 with 5%. The walk steps
                                // to PosPreis, A is on the lower level, so the basis is 90 and
                                // abzug is 4.50.
                                if (item.Preisherkunft == Preisherkunft && item.Ebene < Ebene)
                                {
                                    basis = item.Gesamt;
                                    abzug = ProzentsatzManuell * basis / 100;
                                    break;
                                }

                                // Example: PosPreis Gesamt 100, condition A (Ebene 1) 10%, then
                                // this row also at Ebene 1 with 5%. The walk reaches PosPreis,
                                // which has another type, so the basis is 100 and abzug is 5.00,
                                // not 4.50.
                                if (prevSameItem.Preisherkunft != Preisherkunft ||
                                    (prevSameItem.Preisherkunft == Preisherkunft && prevSameItem.Ebene < Ebene))
                                {
                                    basis = prevSameItem.Gesamt;
                                    abzug = ProzentsatzManuell * basis / 100;
                                    break;
                                }
                            }

                            prevSameItem = null;
                        }
                        else
                        {
                            basis = item.Gesamt;
                            abzug = ProzentsatzManuell * basis / 100;
                        }
                        break;
                    case PreisherkunftTyp.BelegRabatt:
                        basis = item.Gesamt;
                        abzug = ProzentsatzManuell * basis / 100;
                        break;
                    case PreisherkunftTyp.BelegStaffelRabatt:
                        // A run of consecutive BelegStaffelRabatt rows ignores Ebene. Every row in
                        // the run uses the Gesamt of the last row before the run that has another
                        // type.
                        if (item.Preisherkunft == PreisherkunftTyp.BelegStaffelRabatt)  //gleicher Typ
                        {
                            prevSameItem = item;

                            while (prevSameItem.GetPreviousItem(itemCollection) != null)
                            {
                                prevSameItem = prevSameItem.GetPreviousItem(itemCollection);
                                if (prevSameItem == null)
                                    break;

                                if (prevSameItem.Preisherkunft != PreisherkunftTyp.BelegStaffelRabatt)
                                {
                                    basis = prevSameItem.Gesamt;
                                    abzug = ProzentsatzManuell * basis / 100;
                                    break;
                                }
                            }

                            prevSameItem = null;
                        }
                        else
                        {
                            basis = item.Gesamt;
                            abzug = ProzentsatzManuell * basis / 100;
                        }
                        break;
                    // These rows show values computed in RecalcGesamtWert and must not reduce the
                    // chain.
                    case PreisherkunftTyp.PosEinkaufspreis:
                    case PreisherkunftTyp.PosRohertrag:
                    case PreisherkunftTyp.PosErgebnis:
                    case PreisherkunftTyp.BelegErgebnis:
                    case PreisherkunftTyp.BelegErgebnis2:
                        abzug = 0;
                        break;
                    // Any other PreisherkunftTyp is rejected with error 25020.
                    default:
                        throw new OfficeLineException(25020,
                            string.Format("Preisherkunft '{0}' ist ungültig.", Preisherkunft));
                }

                // Only the final value is rounded. Intermediate percentages keep full decimal
                // precision.
                Abzug = waehrung.RoundCash(abzug);
            }
            catch (Exception ex)
            {
                // Every public method here logs the exception and rethrows it unchanged, so
                // callers still see the original error.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Rebuilds the running totals from the PosPreis row of this position up to this row, then
        /// sets this row's own Gesamt. That is either the running value or, for margin and result
        /// rows, a value computed from the position or from other rows.
        /// </summary>
        public void RecalcGesamtWert(Mandant man, BelegPosition pos, int startIndex, PreisherkunftList itemCollection)
        {
            try
            {
                decimal startPrice = 0;

                // Beleg result rows sum other rows instead of chaining, so they need no PosPreis
                // row and start from 0.
                if (Preisherkunft != PreisherkunftTyp.BelegErgebnis && Preisherkunft != PreisherkunftTyp.BelegErgebnis2
                    ) //nur wenn diese Position nicht auf EB oder EB2 basiert
                {
                    // A row of a position without a PosPreis row ahead of it fails here with an
                    // ApplicationException.
                    PreisherkunftItem item = GetPreisItem(itemCollection); //hole die PosPreis Zeile dieser Position
                    if (item == null)
                        throw new ApplicationException("PreisItem nicht vorhanden");

                    // Both branches compute unit price times pos.Menge minus Abzug. The manual
                    // price is used whenever it differs from Betrag or a total already exists.
                    // Example: BetragManuell 12.50, Menge 4, Abzug 0 gives 50.00.
                    if (item.Gesamt == 0 && item.Betrag == item.BetragManuell)
                        item.Gesamt = pos.Parent.Waehrung.RoundCash(item.Betrag * pos.Menge - item.Abzug);
                    else
                        item.Gesamt = pos.Parent.Waehrung.RoundCash(item.BetragManuell * pos.Menge - item.Abzug);

                    startPrice = item.Gesamt;
                }


                //wenn der Index vom Grid gleich -1 ist, da es nichts zum auswählen gibt, wird hier auch 
                //ein Eintrag im Grid erstellt und der Index wird somit gleich -1
                if (startIndex < 0)
                    startIndex = 0;

                // Walks forward from startIndex and rewrites each row's Gesamt from its
                // predecessor. The walk stops at this row, so rows after it keep their old totals.
                for (int i = startIndex; i <= itemCollection.Count - 1; i++)
                {
                    decimal abzug = 0;

                    PreisherkunftItem it = itemCollection[i];
                    PreisherkunftItem prev = it.GetPreviousItem(itemCollection);
                    // A row with no predecessor starts a new position block or is a Beleg result
                    // row. If that row is this one, there is nothing to chain.
                    if (prev == null)
                    {
                        if (it == this)
                            break;
                        continue;
                    }

                    // When the walk starts deeper in the list, the running value restarts from the
                    // predecessor's total. This replaces the PosPreis total computed above.
                    // Example: PosPreis at index 1 with Gesamt 100 and this discount at index 2
                    // with Abzug 10 give a start of 100 and a result of 90.
                    if (startIndex > 1 && i == startIndex)
                        startPrice = prev.Gesamt;

                    // Only rows whose Abzug is a real reduction lower the chain. Price, margin and
                    // result rows pass the previous total through.
                    switch (it.Preisherkunft)
                    {
                        case PreisherkunftTyp.None:
                        case PreisherkunftTyp.PosPreis:
                        case PreisherkunftTyp.PosBedarfsdeckerEinkauf:
                            break;

                        case PreisherkunftTyp.PosRabatt:
                        case PreisherkunftTyp.PosKonditionRechnungswirksam:
                        case PreisherkunftTyp.BelegRabatt:
                        case PreisherkunftTyp.BelegStaffelRabatt:
                        case PreisherkunftTyp.PosKonditionVerdeckt:
                        case PreisherkunftTyp.PosKonditionRechnungsUnwirksam:
                            abzug = it.Abzug;
                            break;

                        case PreisherkunftTyp.PosEinkaufspreis:
                        case PreisherkunftTyp.PosRohertrag:
                        case PreisherkunftTyp.PosErgebnis:
                        case PreisherkunftTyp.BelegErgebnis:
                        case PreisherkunftTyp.BelegErgebnis2:
                            break;
                        default:
                            // The message shows the Preisherkunft of the row that failed.
                            throw new OfficeLineException(25020,
                                string.Format("Preisherkunft '{0}' ist ungültig.", it.Preisherkunft));
                    }

                    // Gesamt of each row depends on its predecessor's Gesamt, so rows must be
                    // processed in list order.
                    it.Gesamt = prev.Gesamt - abzug;
                    startPrice -= abzug;

                    // This row is reached, so the chain stops here.
                    if (it == this)
                    {
                        it = null;
                        break;
                    }
                }

                // When stop is set, the row shows a computed value, and the running startPrice is
                // discarded.
                bool stop = false;
                decimal basis = 0;

                //nachdem der neue Anfangswert errechnet wurde, kann der Resultwert festgelegt werden
                switch (Preisherkunft)
                {
                    // Example: VKMittlererEKPreis 3.20 and Menge 10 give 32.00.
                    case PreisherkunftTyp.PosEinkaufspreis:
                        basis = pos.VKMittlererEKPreis * pos.Menge;
                        stop = true;
                        break;

                    case PreisherkunftTyp.PosRohertrag:
                        basis = pos.VKRoherloes;
                        stop = true;
                        break;

                    // The position's VKRoherloes minus the summed Abzug of this position's
                    // RechnungsUnwirksam condition rows. The rows are matched by UUID.
                    // GetPositionUuid may store a new UUID on the position if none exists yet.
                    case PreisherkunftTyp.PosErgebnis:
                        decimal abz = 0;
                        decimal rec = 0;
                        KonditionList kond = KonditionenManager.GetKonditionen(man, pos);
                        if (kond != null)
                        {
                            var xItems = itemCollection
                                .Where(p => p.BelegPositionUuid != null &&
                                            p.Preisherkunft == PreisherkunftTyp.PosKonditionRechnungsUnwirksam &&
                                            p.BelegPositionUuid == GetPositionUuid(pos)).ToList();
                            rec = xItems.Sum(p => p.Abzug);
                        }

                        basis = pos.VKRoherloes - abz - rec;
                        stop = true;
                        break;

                    // These sums span every position in the list, so the result is only current if
                    // the PosRohertrag or PosErgebnis rows were recalculated first.
                    case PreisherkunftTyp.BelegErgebnis:
                    case PreisherkunftTyp.BelegErgebnis2:
                        decimal EB = 0;
                        if (Preisherkunft == PreisherkunftTyp.BelegErgebnis)
                        {
                            var rItems = itemCollection.Where(p => p.Preisherkunft == PreisherkunftTyp.PosRohertrag)
                                .ToList();
                            EB = rItems.Sum(p => p.Gesamt);
                        }
                        else
                        {
                            var rItems = itemCollection.Where(p => p.Preisherkunft == PreisherkunftTyp.PosErgebnis)
                                .ToList();
                            EB = rItems.Sum(p => p.Gesamt);

                        }

                        basis = EB;
                        stop = true;
                        break;
                }


                if (stop)
                    Gesamt = basis;
                else
                    Gesamt = startPrice;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Turns this row into a heading without amounts, position or type. Clear runs first, so
        /// any earlier values are dropped.
        /// </summary>
        public void InitGruppenKopf(PreisherkunftTemplateTypes templateTyp, PreisherkunftPosTypes posType,
            string bezeichnung)
        {
            Clear();

            TemplateTyp = templateTyp;
            GridPosType = posType;
            Bezeichnung = bezeichnung;
        }



        /// <summary>
        /// Sets up the PosPreis row that starts a position's chain. Its Betrag and BetragManuell
        /// become the unit price, and its Gesamt is price times quantity.
        /// </summary>
        public void InitPosPreis(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType, PreisherkunftList itemCollection)
        {
            try
            {
                Clear();

                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosPreis;
                BelegPositionUuid = GetPositionUuid(pos);
                Bezeichnung = "";

                #region Einzelpreis

                int priceList = 0;
                bool grund = false;
                bool pack = false;
                short dummyShort = 0;
                string dummyText = "";
                decimal prc = 0;

                //kann ignoriert werden, da nur der Wert für die Preisliste ermittelt wird
                bool res = Preise.GetVKEinzelpreis(man, pos.Artikelnummer, pos.AuspraegungsHandle, pos.Parent.A0Konto,
                    pos.Parent.Belegdatum, pos.Menge, ref prc, ref priceList, ref dummyText, pack, ref grund, ref dummyShort);

                // Without a price list number the label reads Preisliste with an empty name.
                string preisListBez = "";
                if (priceList > 0)
                    preisListBez = Do.GetPreislistBezeichnung(man, priceList);
                //UserProperty USER_PRB_Bezeichnung wird überschrieben im WawiMaskPreisherkunft.Helper.ChangeEinzelPreis

                KonditionItem staffelKonditionEinzelpreis = pos.StaffelKonditionEinzelpreis();
                // A Staffel condition on the position takes precedence over the price list in the
                // label.
                Bezeichnung = staffelKonditionEinzelpreis != null
                        ? "Kondition Staffelpreis '" + staffelKonditionEinzelpreis.BezeichnungListe + " " +
                          staffelKonditionEinzelpreis.BezeichnungGruppe + "'"
                    : Bezeichnung = string.Format("Preisliste '{0}'", preisListBez);

                // A nonzero USER_KondEinzelPreis holds the price already produced by the condition
                // calculation.
                decimal preis = ConversionHelper.ToDecimal(pos.UserProperties["USER_KondEinzelPreis"].Value);
                decimal stKond = 0;

                // Sum of the Verdeckt condition amounts. It is added back only when the unit price
                // was entered manually.
                KonditionList kond = KonditionenManager.GetKonditionen(man, pos);
                if (kond != null)
                    stKond = kond
                        .Where(k => k.KonditionTyp == Constants.KonditionTyp.Verdeckt)
                        .Sum(k => k.Betrag ?? 0);

                // Example: a manual Einzelpreis of 20.00 with Verdeckt conditions of 1.50 gives a
                // Betrag of 21.50. A non-manual price uses USER_KondEinzelPreis when it is
                // nonzero, otherwise Einzelpreis.
                if (!pos.IstEinzelpreisManuell && preis != 0)
                    Betrag = preis; //die Berechnung hat stattgefunden
                else if (pos.IstEinzelpreisManuell)
                    Betrag = (pos.Einzelpreis + stKond);
                else
                    Betrag = (pos.Einzelpreis);

                // RecalcGesamtWert multiplies BetragManuell, so it must mirror the Betrag just
                // chosen.
                _betragManuell = Betrag;

                #endregion

                Mengeneinheit = pos.Parent.Wkz;

                // Abzug must be computed before RecalcGesamtWert, because the chain reads each
                // row's Abzug.
                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

        }

        /// <summary>
        /// Shows the unit price and source document of the purchase that covers the position.
        /// Without details, the row keeps its cleared label and amounts.
        /// </summary>
        public void InitPosBedarfdeckerEinkauf(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType, PreisherkunftList itemCollection)
        {
            try
            {
                Clear();

                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosBedarfsdeckerEinkauf;
                BelegPositionUuid = GetPositionUuid(pos);

                BedarfsdeckerDatailsItem datailsItem =
                    PreisherkunftData.GetBedarfsdeckerEinkaufDetails(man, pos);
                if (datailsItem != null)
                {
                    short jahr = datailsItem.Belegjahr;
                    int belegnr = datailsItem.Belegnummer;
                    string belegnummer = man.WawiMethods.FormatBelegnummer(ref jahr, ref belegnr);
                    string text = string.Format("{0} '{1}' Pos. {2}", datailsItem.Belegart, belegnummer,
                        datailsItem.Position);

                    Bezeichnung = text;
                    Betrag = datailsItem.Einzelpreis;
                    Prozentsatz = 0;
                    Abzug = 0;
                    Mengeneinheit = datailsItem.Wkz;
                }

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

        }


        /// <summary>
        /// Sets up the position discount row. Its percentage comes from pos.Rabatt, and its amount
        /// is recalculated against the preceding total.
        /// </summary>
        public void InitPosRabatt(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType, PreisherkunftList itemCollection)
        {
            try
            {
                Clear();

                decimal rabattProzent = 0;
                int rabattlisteNr = 0;
                bool isRabattListX = false;
                // Only rabattlisteNr from this lookup is used, to name the discount list in the
                // label.
                bool hasKondStaffelrabatt = Preise.GetVKRabattsatz(man, pos.Artikelnummer, pos.AuspraegungsHandle, pos.Parent.A0Konto,
                    pos.Parent.Belegdatum, pos.Menge, ref rabattProzent, ref rabattlisteNr, ref isRabattListX);

                KonditionItem staffelKonditionRabatt = pos.StaffelKonditionRabatt();
                string label = string.Empty;
                // A Staffel discount condition on the position replaces the list name in the
                // label.
                if (staffelKonditionRabatt == null)
                {
                    label = Resources.PreisherkunftRabattlisteX0;
                    label = string.Format(label, Do.GetRabattBezeichnung(man, rabattlisteNr));
                }
                else
                {
                    label = Resources.PreisherkunftKonditionStaffelrabattX0X1;
                    label = string.Format(label, staffelKonditionRabatt.BezeichnungListe,
                        staffelKonditionRabatt.BezeichnungGruppe);
                }

                Bezeichnung = label;
                bool hatPreisliste = false;

                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosRabatt;
                BelegPositionUuid = GetPositionUuid(pos);

                Betrag = pos.RabattBetrag;
                Prozentsatz = pos.Rabatt;
                ProzentsatzManuell = Prozentsatz;
                // RecalcAbzug overwrites this value from ProzentsatzManuell, unless the row is a
                // Text or Gruppenkopf row.
                Abzug = pos.RabattBetrag;
                Mengeneinheit = "%";

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets up one condition row. It maps the condition type to a row type, chooses the level
        /// and applies the percentage only when the Staffel quantity is met.
        /// </summary>
        public void InitPosKondition(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType,
            KonditionAbfItem kond, PreisherkunftList itemCollection)
        {
            try
            {
                Clear();

                KonditionId = kond.KonditionID;
                GridPosType = posType;
                BelegPositionUuid = GetPositionUuid(pos);

                // Verdeckt and RechnungsUnwirksam have their own row types. Every other condition
                // type counts as rechnungswirksam.
                switch (kond.KonditionTyp)
                {
                    case Constants.KonditionTyp.Verdeckt:
                        Preisherkunft = PreisherkunftTyp.PosKonditionVerdeckt;
                        break;
                    case Constants.KonditionTyp.RechnungsUnwirksam:
                        Preisherkunft = PreisherkunftTyp.PosKonditionRechnungsUnwirksam;
                        break;
                    default:
                        Preisherkunft = PreisherkunftTyp.PosKonditionRechnungswirksam;
                        break;
                }

                // RechnungsUnwirksam conditions are marked with a trailing asterisk in the label.
                if (kond.KonditionTyp == Constants.KonditionTyp.RechnungsUnwirksam)
                    Bezeichnung = string.Format("{0} {1} *", kond.BezeichnungListe, kond.BezeichnungGruppe);
                else
                    Bezeichnung = string.Format("{0} {1}", kond.BezeichnungListe, kond.BezeichnungGruppe);

                short dummyEbene = 0;
                // Nearest positive Ebene among earlier rows of this position, or 0.
                short prevEbene = LookupPrevEbene(itemCollection);

                // Only an immediately preceding condition row of exactly the same row type passes
                // its level on.
                PreisherkunftItem x = GetPreviousItem(itemCollection);
                if (x != null && ((x.Preisherkunft == PreisherkunftTyp.PosKonditionRechnungswirksam ||
                                   x.Preisherkunft == PreisherkunftTyp.PosKonditionVerdeckt) ||
                                  x.Preisherkunft == PreisherkunftTyp.PosKonditionRechnungsUnwirksam))
                    if (x.Preisherkunft == Preisherkunft)
                        dummyEbene = x.Ebene;

                x = null;

                // The level is the largest of the condition's own Ebene, the same-type
                // predecessor's level and prevEbene. Example: kond.Ebene 1 after a row on level 2
                // gives 2.
                Ebene = kond.Ebene;
                if (Ebene < dummyEbene)
                    Ebene = dummyEbene;

                if (Ebene < prevEbene)
                    Ebene = prevEbene;

                Betrag = kond.Betrag ?? 0; //für diese Anzeige muss auch die Staffelkondition berücksichtigt werden - deshalb KondAbfItem
                Prozentsatz = kond.KonditionSatz ?? 0;

                StaffelMenge = kond.StaffelMenge ?? 0;
                // An unmet Staffel quantity leaves ProzentsatzManuell at 0, so RecalcAbzug yields
                // no reduction while Prozentsatz still shows the rate.
                ProzentsatzManuell = KonditionenManager.ValidateKonditionenStaffelmenge(man, pos, kond, null)
                    ? Prozentsatz
                    : 0;
                Mengeneinheit = "%";
                // RecalcAbzug replaces this with the percentage of the basis, except on Text and
                // Gruppenkopf rows.
                Abzug = kond.Betrag ?? 0;

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets up a row for one of the three document-level discounts. It always opens a new level
        /// above earlier rows.
        /// </summary>
        public void InitBelegRabatt(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType, short belegRabattIndex,
            PreisherkunftList itemCollection)
        {
            try
            {
                // Index 0 raises ArgumentNullException, and values outside 1 to 3 raise
                // ArgumentException, both before the row is touched.
                if (belegRabattIndex == 0)
                    throw new ArgumentNullException("belegRabattIndex");

                if (belegRabattIndex < 1 || belegRabattIndex > 3)
                    throw new ArgumentException("belegRabattIndex");

                Clear();

                BelegRabattIndex = belegRabattIndex;
                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.BelegRabatt;
                BelegPositionUuid = GetPositionUuid(pos);


                switch (BelegRabattIndex)
                {
                    case 1:
                        Bezeichnung = pos.Parent.Rabatttext1;
                        Prozentsatz = pos.Parent.Rabatt1;
                        break;
                    case 2:
                        Bezeichnung = pos.Parent.Rabatttext2;
                        Prozentsatz = pos.Parent.Rabatt2;
                        break;
                    case 3:
                        Bezeichnung = pos.Parent.Rabatttext3;
                        Prozentsatz = pos.Parent.Rabatt3;
                        break;
                }

                short prevEbene = LookupPrevEbene(itemCollection);

                // Clear has set Ebene to 0, so this always places the row one level above the
                // nearest earlier level. Example: prevEbene 2 gives 3.
                if (Ebene <= prevEbene)
                    Ebene = (short) (prevEbene + 1);

                ProzentsatzManuell = Prozentsatz;
                Mengeneinheit = "%";

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets up a Staffel discount row. Consecutive Staffel discount rows share one level and,
        /// through RecalcAbzug, one basis.
        /// </summary>
        public void InitBelegStaffelrabatt(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType,
            BelegStaffelrabatt staffelrabatt, PreisherkunftList itemCollection)
        {
            try
            {
                if (staffelrabatt == null)
                    throw new ArgumentNullException("staffelrabatt");

                Clear();

                BelegStaffelrabattId = staffelrabatt.Handle;
                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.BelegStaffelRabatt;
                BelegPositionUuid = GetPositionUuid(pos);

                Bezeichnung = staffelrabatt.Rabattart;

                short ebene = 0;
                short prevEbene = LookupPrevEbene(itemCollection);

                PreisherkunftItem leadingItem = GetPreviousItem(itemCollection);
                if (leadingItem != null && leadingItem.Preisherkunft == PreisherkunftTyp.BelegStaffelRabatt)  //gleicher Typ,
                    ebene = leadingItem.Ebene;

                leadingItem = null;

                // A preceding Staffel discount row with a positive level passes that level on.
                // Otherwise the row opens the next level above prevEbene.
                if (ebene > 0)
                    Ebene = ebene; //hat eine Ebene einen Wert, sollte sie nicht verändert werden
                else if (Ebene <= prevEbene)
                    Ebene = (short) (prevEbene + 1);

                Betrag = staffelrabatt.Rabattwert;
                Prozentsatz = staffelrabatt.RabattProzent;
                ProzentsatzManuell = Prozentsatz;
                Mengeneinheit = "%";

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Shows the average purchase price. RecalcGesamtWert replaces its Gesamt with that price
        /// times the quantity.
        /// </summary>
        public void InitPosEinkaufsPreis(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType,
            PreisherkunftList itemCollection)
        {
            try
            {
                Clear();

                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosEinkaufspreis;
                BelegPositionUuid = GetPositionUuid(pos);
                Bezeichnung = Resources.PreisherkunftEinkaufspreis;

                Betrag = pos.VKMittlererEKPreis;
                Mengeneinheit = pos.Parent.Wkz;

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Shows the position's VKRoherloes. RecalcGesamtWert uses the same value as Gesamt.
        /// </summary>
        public void InitPosRohertrag(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType,
            PreisherkunftList itemCollection)
        {
            try
            {
                Clear();

                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosRohertrag;
                BelegPositionUuid = GetPositionUuid(pos);
                Bezeichnung = Resources.PreisherkunftRohertrag;

                Betrag = pos.VKRoherloes;
                Mengeneinheit = pos.Parent.Wkz;

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Shows VKRoherloes reduced by RechnungsUnwirksam conditions. Betrag subtracts the
        /// condition amounts, while Gesamt subtracts this position's condition rows' Abzug.
        /// </summary>
        public void InitPosErgebnis(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType,
            PreisherkunftList itemCollection)
        {
            try
            {
                decimal kondAbz = 0;

                Clear();

                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosErgebnis;
                BelegPositionUuid = GetPositionUuid(pos);
                Bezeichnung = Resources.PreisherkunftRohertragAbzglRechnungsunwKond;

                // With no condition list, kondAbz stays 0 and Betrag equals VKRoherloes.
                KonditionList kond = KonditionenManager.GetKonditionen(man, pos);
                if (kond != null)
                    kondAbz = kond
                        .Where(p => p.KonditionTyp == Constants.KonditionTyp.RechnungsUnwirksam)
                        .Sum(p => p.Betrag ?? 0);

                Betrag = pos.VKRoherloes - kondAbz;
                Mengeneinheit = pos.Parent.Wkz;

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets up a document-wide result row. With v2 set it sums the PosErgebnis rows of all
        /// positions, otherwise the PosRohertrag rows.
        /// </summary>
        public void InitBelegErgebnis(Mandant man, BelegPosition pos, PreisherkunftPosTypes posType,
            PreisherkunftList itemCollection, bool v2)
        {
            try
            {
                Clear();

                GridPosType = posType;
                BelegPositionUuid = GetPositionUuid(pos);

                if (v2)
                {
                    Preisherkunft = PreisherkunftTyp.BelegErgebnis2;
                }
                else
                {
                    Preisherkunft = PreisherkunftTyp.BelegErgebnis;
                }

                decimal EB = 0;
                // GetPreviousItem returns null for these types, so RecalcAbzug sets Abzug to 0 and
                // the chain in RecalcGesamtWert stops at this row.
                if (Preisherkunft == PreisherkunftTyp.BelegErgebnis)
                {
                    Bezeichnung = Resources.PreisherkunftGesamtergebnisRohertrag;
                    var rItems = itemCollection.Where(p => p.Preisherkunft == PreisherkunftTyp.PosRohertrag).ToList();
                    EB = rItems.Sum(p => p.Gesamt);
                }
                else
                {
                    Bezeichnung = Resources.PreisherkunftGesamtergebnisAbzglRechnUnwKond;
                    var rItems = itemCollection.Where(p => p.Preisherkunft == PreisherkunftTyp.PosErgebnis).ToList();
                    EB = rItems.Sum(p => p.Gesamt);
                }

                // Betrag mirrors the sum at setup time. Gesamt is recomputed by RecalcGesamtWert
                // from the same rows.
                Betrag = EB;
                Mengeneinheit = pos.Parent.Wkz;

                RecalcAbzug(pos.Parent.Waehrung, itemCollection);
                RecalcGesamtWert(man, pos, GetItemIndex(itemCollection), itemCollection);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Walks back through this position's rows and returns the first positive Ebene. Rows on
        /// level 0 are passed over, and 0 is returned when none is found.
        /// </summary>
        public short LookupPrevEbene(PreisherkunftList itemCollection)
        {
            try
            {
                short ebene = 0;

                PreisherkunftItem prev = this;
                while (true)
                {
                    prev = prev.GetPreviousItem(itemCollection);
                    if (prev == null)
                        break;

                    if (prev.Ebene > 0)
                    {
                        ebene = prev.Ebene;
                        break;
                    }
                }

                return ebene;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns -1 when this row is not in the list. Callers rely on GetPreviousItem then
        /// finding nothing.
        /// </summary>
        public int GetItemIndex(PreisherkunftList itemCollection)
        {
            return itemCollection.IndexOf(this);
        }

        /// <summary>
        /// Returns the nearest earlier non-text, non-heading row of the same position, or null.
        /// Rows with an empty UUID do not end the search and can be returned.
        /// </summary>
        public PreisherkunftItem GetPreviousItem(PreisherkunftList itemCollection)
        {
            try
            {
                // Beleg result rows span all positions and never have a predecessor. This keeps
                // them out of the chain.
                if (Preisherkunft == PreisherkunftTyp.BelegErgebnis ||  Preisherkunft == PreisherkunftTyp.BelegErgebnis2)
                    return null;

                int index = GetItemIndex(itemCollection);

                for (int iPos = index - 1; iPos >= 0; iPos--)
                {
                    if (iPos < 0)
                        break;

                    PreisherkunftItem item = itemCollection[iPos];

                    // A row belonging to another position ends the search, so the first row of a
                    // position has no predecessor.
                    if (!string.IsNullOrEmpty(item.BelegPositionUuid) && !string.Equals(item.BelegPositionUuid, BelegPositionUuid))
                        break;

                    if (item.GridPosType == PreisherkunftPosTypes.Text ||
                        item.GridPosType == PreisherkunftPosTypes.Gruppenkopf)
                        continue;

                    return item;
                }

                return null;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Resets every calculated and descriptive field. CollectionKey and Bag are kept.
        /// </summary>
        private void Clear()
        {
            TemplateTyp = PreisherkunftTemplateTypes.Standard;
            GridPosType = PreisherkunftPosTypes.None; //keine Belegposition
            Preisherkunft = PreisherkunftTyp.None;
            _betragManuell = 0;
            _prozentsatzManuell = 0;
            Bezeichnung = "";
            Ebene = 0;
            Prozentsatz = 0;
            Betrag = 0;
            Abzug = 0;
            Gesamt = 0;
            Mengeneinheit = "";
            KonditionId = 0;
            BelegRabattIndex = 0;
            BelegStaffelrabattId = 0;
            BelegPositionUuid = null;
        }

        /// <summary>
        /// Finds the PosPreis row that starts this position's chain: this row itself or an earlier
        /// row with the same UUID. Returns null if there is none.
        /// </summary>
        private PreisherkunftItem GetPreisItem(PreisherkunftList itemCollection)
        {
            if (Preisherkunft == PreisherkunftTyp.PosPreis)
                return this;

            PreisherkunftItem item = GetPreviousItem(itemCollection);
            while (item != null)
            {
                // Stops at the first row with a different UUID, including a null one.
                if (!string.Equals(item.BelegPositionUuid, BelegPositionUuid))
                    break;

                if (item.Preisherkunft == PreisherkunftTyp.PosPreis)
                    return item;

                item = item.GetPreviousItem(itemCollection);
            }

            return null;
        }

        /// <summary>
        /// Gives each position a stable id that all its rows share. The id is created once and kept
        /// in the position's Bag.
        /// </summary>
        internal string GetPositionUuid(BelegPosition pos)
        {
            // The stored id is reused whenever it is present and not blank.
            string uuid = pos.Bag.ExistParameter("$uuid") ? pos.Bag.StringValues["$uuid"] : null;
            if (string.IsNullOrWhiteSpace(uuid))
            {
                // A new GUID is written back under $uuid, so later rows of the same position get
                // the same value.
                uuid = Guid.NewGuid().ToString(); //die MotherGuid aktieller Vorgang ist nicht eindeutig
                pos.Bag.StringValues["$uuid"] = uuid; //lege UUID am Beleg ab
            }

            return uuid;
        }
    }
}
