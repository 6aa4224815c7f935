/*
 * Builds and recalculates one row of a price-origin breakdown for a document line (BelegPosition),
 * held in a PreisherkunftListAccess list together with its sibling rows. Each Init method clears
 * the row and fills its kind, text, Betrag and percentage from the position, its parent document
 * or a condition. It then calls RecalcAbzug and RecalcGesamtWert for the row's own list index.
 * Rows form a chain per position: GetPreviousItem walks back to the nearest non-text, non-header
 * row of the same position, and each row's Gesamt is the previous row's Gesamt minus its own
 * Abzug, starting from the price row. Because each row reads the Gesamt and Ebene of earlier rows,
 * the row must already sit in the list and earlier rows must be initialized first. ChangesToBeleg
 * writes edited amounts and percentages back to the position or document and has it recalculated.
 */
using System;
using System.Linq;
using Constants = belnetor.Sage100.Wawi.Konditionen.Constants;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Konditionen.Data;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using belnetor.Sage100.Wawi.Konditionen.Extensions;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Konditionen.Preisherkunft
{
    /// <summary>
    /// Holds display values (Bezeichnung, Betrag, Prozentsatz, Mengeneinheit) and computed values
    /// (Abzug, Gesamt) of one row. Abzug can only be set inside this class; Gesamt is a public
    /// field, but the Recalc methods overwrite it on each run.
    /// </summary>
    [Obsolete("Nur für altes Access Formular, nach Umstellung entfernen.")]
    public class PreisherkunftItemAccess
    {
        #region private member
        /// <summary>
        /// Company context passed to every price, discount, condition and number-formatting lookup;
        /// the constructor requires it to be non-null.
        /// </summary>
        private Mandant _man;
        /// <summary>
        /// Owning list. GetItemIndex, GetPreviousItem and the document-wide sums all read it, so
        /// this row's place in it decides which rows count as its predecessors.
        /// </summary>
        private PreisherkunftListAccess _itemCollection;
        /// <summary>
        /// Backing field of BetragManuell. InitPosPreis writes it directly so that the setter's
        /// recalculation does not run before the row is fully set up.
        /// </summary>
        private decimal _betragManuell;
        private decimal _prozentsatzManuell;
        /// <summary>
        /// Which of the parent document's three discount slots (1 to 3) a BelegRabatt row maps to.
        /// Clear resets it to 0, and ChangesToBeleg uses it to pick Rabatt1, Rabatt2 or Rabatt3.
        /// </summary>
        private Int16 _belegRabattIndex;
        #endregion

        #region Public properties

        public PreisherkunftPosTypes GridPosType;
        public string Bezeichnung;
        public string CollectionKey { get;set; }
        public  BelegPosition BelegPosition { get;}
        public PreisherkunftTyp Preisherkunft { private set; get; }

        public KonditionList Konditionen
        {
            get
            {
                // Calls KonditionenManager.GetKonditionen for this row's position on every read;
                // repeated reads within one method each make that call again.
                return KonditionenManager.GetKonditionen(_man, this.BelegPosition);
            }
        }

        /// <summary>
        /// Level for conditions and discounts. Rows of the same kind on the same Ebene share one
        /// base in RecalcAbzug, and a higher Ebene builds on the lower one's Gesamt. The value 0
        /// means unset, and LookupPrevEbene skips it.
        /// </summary>
        public Int16 Ebene;
        public Decimal Prozentsatz;
        public Decimal Betrag;
        /// <summary>
        /// Setting either manual value recalculates only this row: first Abzug from its
        /// predecessor, then Gesamt. Rows after it keep their old Gesamt until they are
        /// recalculated in turn.
        /// </summary>
        public Decimal BetragManuell {
            get => _betragManuell;
            set { _betragManuell = value; RecalcAbzug(); RecalcGesamtWert(this.GetItemIndex()); }
        }

        public Decimal ProzentsatzManuell { 
            get => _prozentsatzManuell;
            set { _prozentsatzManuell = value; RecalcAbzug(); RecalcGesamtWert(this.GetItemIndex()); }
        }

        public Decimal Abzug { private set; get; }
        public Decimal Gesamt;
        public string Mengeneinheit;

        public KonditionItem Kondition { private set; get; }
        public BelegStaffelrabatt BelegStaffelrabatt { private set; get; }
        #endregion

        #region Konstruktor

        /// <summary>
        /// All three arguments are required. The constructor does not add the row to itemCol, and
        /// the row has no kind until an Init method runs.
        /// </summary>
        public PreisherkunftItemAccess(Mandant man, BelegPosition pos, PreisherkunftListAccess itemCol)
        {
            this.GridPosType = PreisherkunftPosTypes.None;
            Preisherkunft = PreisherkunftTyp.None;
            this._man = man ?? throw new ArgumentNullException("Mandant");
            this.BelegPosition = pos ?? throw new ArgumentNullException("BelegPosition");
            this._itemCollection = itemCol ?? throw new ArgumentNullException("PreisherkunftList");
        }
        #endregion
        #region public Member

        /// <summary>
        /// Sets only the kind, the grid type and the text, and runs no recalculation. With posType
        /// Text or Gruppenkopf, RecalcAbzug returns early and GetPreviousItem skips the row, so it
        /// never takes part in the chain.
        /// </summary>
        public void InitGruppenKopf(PreisherkunftPosTypes posType, String bezeichenung)
        {
            Clear();
            this.GridPosType = posType;
            this.Bezeichnung = bezeichenung;
        }

        /// <summary>
        /// Builds the price row that starts a position's chain; its Gesamt is the base that all
        /// later discount and condition rows subtract from.
        /// </summary>
        public void InitPosPreis(PreisherkunftPosTypes posType)
        {
            try
            {
                Clear();

                this.GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosPreis;
                this.Bezeichnung = "";
                Int32 priceList = 0;
                Boolean attachSurchargeArticle = false;
                Boolean attLumpSum = false;
                Int16 pf = 0;
                String orgVK = "";
                Decimal outDecimal = new Decimal();
                // Of this lookup only priceList is used afterwards: the list name is fetched only
                // when it is above 0, otherwise the text shows empty quotes.
                Boolean attlufuet = Preise.GetVKEinzelpreis(_man, this.BelegPosition.Artikelnummer, this.BelegPosition.AuspraegungsHandle, this.BelegPosition.Parent.A0Konto, this.BelegPosition.Parent.Belegdatum, this.BelegPosition.Menge, ref outDecimal, ref priceList, ref orgVK, attachSurchargeArticle, ref attLumpSum, ref pf);
                String bezeichnungPriscelist = "";
                if (priceList > 0) bezeichnungPriscelist = PreisherkunftData.GetPreislistBezeichnung(_man, priceList);

                // A staffel price condition on the position takes precedence over the price list
                // in the row text.
                KonditionItem staffelKond = this.BelegPosition.StaffelKonditionEinzelpreis();



                this.Bezeichnung = staffelKond != null ? "Kondition Staffelpreis '" + staffelKond.BezeichnungListe + " " + staffelKond.BezeichnungGruppe + "'" : this.Bezeichnung = string.Format("Preisliste '{0}'", bezeichnungPriscelist);
                // Value of the user field that ChangesToBeleg writes. A value of 0 counts as not
                // set, and the code then falls through to Einzelpreis.
                Decimal einzelpreis = this.BelegPosition.UserProperties["USER_KondEinzelPreis"].Value.ToDecimal();
                // Sum of Betrag over all Verdeckt conditions of the position, with null amounts
                // counted as 0; it is used only when the price was entered manually.
                Decimal verdpreis = this.Konditionen.Where(k => k.KonditionTyp == Constants.KonditionTyp.Verdeckt).Sum(k => k.Betrag.GetValueOrDefault());
                // Wenn Verdeckte Kondition vorhanden und nicht die manuelle Position einzelpreis manuell geändert wurde, 
                // dann aus Benutzerfeld lesen sonst aus Betrag
                if (!this.BelegPosition.IstEinzelpreisManuell && einzelpreis != Decimal.Zero) Betrag = einzelpreis;

                // EP manuell
                else if (this.BelegPosition.IstEinzelpreisManuell)
                {
                    // Example: a manual Einzelpreis of 9.00 with Verdeckt conditions totalling
                    // 1.00 gives Betrag 10.00.
                    this.Betrag = this.BelegPosition.Einzelpreis + verdpreis;
                } else
                {
                    this.Betrag = this.BelegPosition.Einzelpreis;
                }
                // BetragManuell starts equal to Betrag, so the first Gesamt is Betrag times
                // quantity.
                this._betragManuell = this.Betrag;
                this.Mengeneinheit = BelegPosition.Parent.Wkz;
                // Order matters: Abzug must be current before RecalcGesamtWert subtracts it from
                // the price.
                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                // Logs the exception and rethrows it unchanged, as the other Init, Recalc and
                // lookup methods do.
                TraceLog.LogException(ex);
                throw;
            }
        }

        public void RecalcAbzug()
        {
            try
            {
                // Text and header rows keep whatever Abzug they have.
                if (GridPosType == PreisherkunftPosTypes.Text) return;
                if (GridPosType == PreisherkunftPosTypes.Gruppenkopf) return;

                var previtem = GetPreviousItem();
                // A row with no predecessor in its position, such as the price row itself, reduces
                // nothing.
                if (previtem == null) { this.Abzug = 0.0m; return; }
                
                PreisherkunftItemAccess itm = null;
                decimal bzValue = 0;
                decimal absValue = 0;

                
                switch (this.Preisherkunft)
                {
                    case PreisherkunftTyp.None:
                        break;
                    case PreisherkunftTyp.PosPreis:
                    case PreisherkunftTyp.PosBedarfsdeckerEinkauf:
                        // nothig
                        break;
                    case PreisherkunftTyp.PosRabatt:
                        // A position discount compounds on the row right before it: 10 % after a
                        // row with Gesamt 50.00 gives Abzug 5.00.
                        bzValue = previtem.Gesamt;
                       
                        absValue = (this.ProzentsatzManuell * bzValue)/100;
                        break;
                    case PreisherkunftTyp.PosKonditionRechnungswirksam:
                    case PreisherkunftTyp.PosKonditionVerdeckt:
                    case PreisherkunftTyp.PosKonditionRechnungsUnwirksam:
                        // gleiche Ebene
                        if (previtem.Preisherkunft == this.Preisherkunft)
                        {
                            itm = previtem;
                            while (itm.GetPreviousItem() != null)
                            {
                                itm = itm.GetPreviousItem();
                                if (itm == null) break;
                                // gleiche Ebene unterbrochen durch andere?
                                if (previtem.Preisherkunft == this.Preisherkunft && previtem.Ebene < this.Ebene)
                                {
                                    bzValue = previtem.Gesamt;
                                    absValue = this.ProzentsatzManuell * bzValue / 100;
                                    break;
                                }
                                
                                // davor andere irgendwas
                                if (itm.Preisherkunft != this.Preisherkunft || (itm.Preisherkunft == this.Preisherkunft && itm.Ebene < this.Ebene))
                                {
                                    bzValue = itm.Gesamt;
                                    absValue = this.ProzentsatzManuell * bzValue / 100;
                                    break;
                                }
                            }

                            itm = null;
                        } else
                        {
                            bzValue = previtem.Gesamt;
                            absValue = this.ProzentsatzManuell * bzValue / 100;
                        } 
                        break;
                    case PreisherkunftTyp.BelegRabatt:
                        // Alle Positionen abzgl. Kond
                        bzValue = previtem.Gesamt;
                        absValue = this.ProzentsatzManuell * bzValue / 100;
                        break;
                    case PreisherkunftTyp.BelegStaffelRabatt:
                        // A run of consecutive staffel discount rows all use the Gesamt of the
                        // last row before the run as their base. They therefore apply side by side
                        // rather than one after another.
                        if (previtem.Preisherkunft == PreisherkunftTyp.BelegStaffelRabatt)
                        {
                            itm = previtem;
                            while (itm.GetPreviousItem() != null)
                            {
                                itm = itm.GetPreviousItem();
                                if (itm == null) break;
                                if (itm.Preisherkunft != PreisherkunftTyp.BelegStaffelRabatt)
                                {
                                    bzValue = itm.Gesamt;
                                    absValue = this.ProzentsatzManuell * bzValue / 100;
                                    break;
                                }
                            }
                            itm = null;
                        }
                        else
                        {
                            bzValue = previtem.Gesamt;
                            absValue = this.ProzentsatzManuell * bzValue / 100;
                        }
                        break;
                    // Cost and result rows never reduce the chain; their Gesamt is set by
                    // RecalcGesamtWert's own switch.
                    case PreisherkunftTyp.PosEinkaufspreis:
                    case PreisherkunftTyp.PosRohertrag:
                    case PreisherkunftTyp.PosErgebnis:
                    case PreisherkunftTyp.BelegErgebnis:
                    case PreisherkunftTyp.BelegErgebnis2:
                        absValue = 0;
                        break;
                    default:
                        // Any PreisherkunftTyp value without a case here fails with error code
                        // 25020.
                        throw new OfficeLineException(25020, string.Format("Preisherkunft '{0}' ist ungültig.", Preisherkunft));
                }

                // Rounded with the document currency's RoundCash, so the Gesamt values built from
                // it stay in cash precision.
                Abzug = BelegPosition.Parent.Waehrung.RoundCash(absValue);
               
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

        }

        /// <summary>
        /// Gesamt - Wert neu berechnen ab Start index
        /// </summary>
        /// <param name="startIndex"></param>
        public void RecalcGesamtWert(Int32 startIndex)
        {
            // Refreshes the price row's Gesamt first, then applies Abzug values from startIndex up
            // to this row, and finally sets this row's Gesamt. Cost and result rows take a value
            // computed directly from the position or the list instead of from the chain.
            try
            {
                PreisherkunftItemAccess itm = null;
                PreisherkunftItemAccess prevIt = null;

                decimal bzValue = new decimal();
                // immer 1x ausführen für die RW Kondition (index = 0)
                if (Preisherkunft != PreisherkunftTyp.BelegErgebnis && Preisherkunft != PreisherkunftTyp.BelegErgebnis2)
                {
                    // GetPreisItem must find a PosPreis row for this position, either this row or
                    // an earlier one, because its result is dereferenced. Refreshing it here keeps
                    // the chain's base current.
                    itm = GetPreisItem();

                    // Both branches give BetragManuell times quantity minus the price row's Abzug,
                    // rounded; the first branch is taken only when Betrag equals BetragManuell.
                    // Example: 12.50 × 4 − 0 gives 50.00.
                    if (itm.Gesamt == 0.0m && (itm.Betrag == itm.BetragManuell))
                    {
                        itm.Gesamt = BelegPosition.Parent.Waehrung.RoundCash(itm.Betrag * this.BelegPosition.Menge - itm.Abzug);
                    }
                    else
                    {
                        itm.Gesamt = BelegPosition.Parent.Waehrung.RoundCash(itm.BetragManuell * this.BelegPosition.Menge - itm.Abzug);
                    }
                    bzValue = itm.Gesamt;
                    itm = null;
                }
                

                if (startIndex < 0) startIndex = 0;
                // Every caller in this class passes this row's own index, so the loop usually
                // handles just this row. In any case it stops at this row, and rows after it are
                // left unchanged.
                for (int i = startIndex; i <= _itemCollection.Count - 1; i++)
                {
                    Decimal absValue = new Decimal();

                    itm = _itemCollection[i];
                    prevIt = itm.GetPreviousItem();
                    // Rows without a predecessor (price rows and document totals) are not derived
                    // here; reaching this row that way ends the loop.
                    if (prevIt == null)
                    {
                        if (itm == this) break;
                        continue;
                    }

                    // When starting further down the list, the running value is resynced to the
                    // predecessor's Gesamt; for start indexes 0 and 1 it stays the price row's
                    // Gesamt.
                    if (startIndex > 1 && i == startIndex) bzValue = prevIt.Gesamt;
                    
                    switch (itm.Preisherkunft)
                    {
                        case PreisherkunftTyp.None:
                            break;
                        case PreisherkunftTyp.PosPreis:
                        case PreisherkunftTyp.PosBedarfsdeckerEinkauf:
                            // nothig
                            break;
                        case PreisherkunftTyp.PosRabatt:
                        case PreisherkunftTyp.PosKonditionRechnungswirksam:
                        case PreisherkunftTyp.BelegRabatt:
                        case PreisherkunftTyp.BelegStaffelRabatt:
                        case PreisherkunftTyp.PosKonditionVerdeckt:
                        case PreisherkunftTyp.PosKonditionRechnungsUnwirksam:
                            absValue = itm.Abzug;
                            break;
                        case PreisherkunftTyp.PosEinkaufspreis:
                        case PreisherkunftTyp.PosRohertrag:
                        case PreisherkunftTyp.PosErgebnis:
                        case PreisherkunftTyp.BelegErgebnis:
                        case PreisherkunftTyp.BelegErgebnis2:
                            break;
                        default:
                            throw new OfficeLineException(25020, string.Format("Preisherkunft '{0}' ist ungültig.", itm.Preisherkunft));
                    }
                    // Each row's Gesamt is its predecessor's minus its own Abzug: 50.00 followed
                    // by a 10 % discount with Abzug 5.00 gives 45.00. Cost and result rows simply
                    // copy the predecessor here.
                    itm.Gesamt = prevIt.Gesamt - absValue;
                    bzValue -= absValue;
                    if (itm == this)
                    {
                        itm = null;
                        break;
                    }
                    itm = null;
                }
               
                // neuen Gesamtwert holen. RW Kond
                Decimal gesamt = 0.0m;
                Boolean hasData = false;

                // Position RohertragsDeckung
                switch (Preisherkunft)
                {
                    case PreisherkunftTyp.PosEinkaufspreis:
                        // Cost row: VKMittlererEKPreis times the position's quantity.
                        gesamt = BelegPosition.VKMittlererEKPreis * this.BelegPosition.Menge;
                        hasData = true;
                        break;
                    case PreisherkunftTyp.PosRohertrag:
                        gesamt = BelegPosition.VKRoherloes;
                        hasData = true;
                        break;
                    case PreisherkunftTyp.PosErgebnis:
                        decimal verdKond = 0;

                        decimal rechnungsunwKond = 0;
                        if (this.Konditionen != null)
                        {

                            // Sums the Abzug of the RechnungsUnwirksam condition rows that belong
                            // to the same position, matched by the position's CollectionKey across
                            // the whole list.
                            var vkonds = _itemCollection.Where(p => p.BelegPosition != null
                            && p.BelegPosition.CollectionKey == this.BelegPosition.CollectionKey
                            && p.Preisherkunft == PreisherkunftTyp.PosKonditionRechnungsUnwirksam).ToList();
                            rechnungsunwKond = vkonds.Sum(k => k.Abzug);
                        }
                        gesamt = BelegPosition.VKRoherloes - verdKond - rechnungsunwKond;
                        hasData = true;
                        break;
                    case PreisherkunftTyp.BelegErgebnis:
                    case PreisherkunftTyp.BelegErgebnis2:
                        decimal reti = new decimal();
                        if (Preisherkunft == PreisherkunftTyp.BelegErgebnis)
                        {
                            // Document totals add up the Gesamt of matching rows from every
                            // position in the list, so those rows must be current first.
                            var rtohn = _itemCollection.Where(p => p.Preisherkunft == PreisherkunftTyp.PosRohertrag).ToList();
                            reti = rtohn.Sum(p => p.Gesamt);
                        } else
                        {
                            var rtohn = _itemCollection.Where(p => p.Preisherkunft == PreisherkunftTyp.PosErgebnis).ToList();
                            reti = rtohn.Sum(p => p.Gesamt);
                        }
                        gesamt = reti;
                        hasData = true;
                        break;
                }


                // Cost and result rows take their computed value. All other rows take the running
                // value, which is the predecessor's Gesamt minus their own Abzug, or the refreshed
                // price Gesamt for the price row.
                this.Gesamt = hasData ? gesamt : bzValue;
              
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Holen der ersten Wert werte (Preisliste)
        /// </summary>
        /// <returns></returns>
        private PreisherkunftItemAccess GetPreisItem()
        {
            // Walks back only within the same position and returns null when no PosPreis row
            // precedes this one.
            if (this.Preisherkunft == PreisherkunftTyp.PosPreis) return this;

            PreisherkunftItemAccess itm = GetPreviousItem();
            while (itm != null)
            {
                if (itm.BelegPosition != this.BelegPosition) break; ;
                if (itm.Preisherkunft == PreisherkunftTyp.PosPreis) return itm;
                itm = itm.GetPreviousItem();
            }
            return null;
        }

        /// <summary>
        /// Position mit der Herkunft des Einkaufpreises von der Beschaffung
        /// </summary>
        /// <param name="posType"></param>
        public void InitPosBedarfdeckerEinkauf(PreisherkunftPosTypes posType)
        {
            // Looks up the covering document line through GetBedarfsdeckerEinkaufDetails. Without
            // a result, the row keeps the values Clear set, apart from its kind and grid type.
            try
            {
                Clear();

                this.GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosBedarfsdeckerEinkauf;

                // Suchen nach Beschaffung

                var detail = PreisherkunftData.GetBedarfsdeckerEinkaufDetails(_man, BelegPosition);
                if (detail != null)
                {
                    short belegjahr = detail.Belegjahr;
                    int belegnummer = detail.Belegnummer;
                    // Year and number are copied into locals because FormatBelegnummer takes them
                    // by ref.
                    String belegnr = _man.WawiMethods.FormatBelegnummer(ref belegjahr, ref belegnummer);
                    this.Bezeichnung = string.Format("{0} '{1}' Pos. {2}", detail.Belegart, belegnr, detail.Position);
                    this.Betrag = detail.Einzelpreis;
                    this.Prozentsatz = 0;
                    this.Abzug = Decimal.Zero;
                    Mengeneinheit = detail.Wkz;
                }

                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Anzeige und Werte für Rabattposition
        /// </summary>
        /// <param name="posType"></param>
        public void InitPosRabatt(PreisherkunftPosTypes posType)
        {
            try
            {
                Clear();

                Decimal outDecimal = 0;
                Int32 discountList = 0;
                Boolean attLumpSum = false;

                Boolean attlufuet = Preise.GetVKRabattsatz(_man, this.BelegPosition.Artikelnummer, this.BelegPosition.AuspraegungsHandle, this.BelegPosition.Parent.A0Konto, this.BelegPosition.Parent.Belegdatum, this.BelegPosition.Menge, ref outDecimal, ref discountList, ref attLumpSum);
                // A staffel discount condition on the position takes precedence over the discount
                // list in the text; discountList is filled by the lookup just above.
                KonditionItem staffelKond = this.BelegPosition.StaffelKonditionRabatt();
                if (staffelKond == null)
                    this.Bezeichnung = "Rabattliste '" + PreisherkunftData.GetRabattBezeichnung(_man, discountList) + "'";
                else
                    this.Bezeichnung = "Kondition Staffelrabatt '" + staffelKond.BezeichnungListe + " " + staffelKond.BezeichnungGruppe + "'";

                this.GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosRabatt;

                this.Betrag = BelegPosition.RabattBetrag;
                this.Prozentsatz = BelegPosition.Rabatt;
                // The setter runs both recalculations once with the new percentage; the explicit
                // calls below run them again after Abzug and Mengeneinheit are set.
                this.ProzentsatzManuell = this.Prozentsatz;
                this.Abzug = BelegPosition.RabattBetrag;
                Mengeneinheit = "%";

                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        public void InitPosKondition(PreisherkunftPosTypes posType, KonditionAbfItem kond)
        {
            try
            {
                Clear();
                this.Kondition = kond;
                this.GridPosType = posType;

                // Verdeckt and RechnungsUnwirksam types map to their own kinds, and every other
                // condition type counts as RechnungsWirksam.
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
                // RechnungsUnwirksam rows get a trailing asterisk in the text.
                switch (kond.KonditionTyp)
                {
                    case Constants.KonditionTyp.RechnungsUnwirksam:
                       Bezeichnung = kond.BezeichnungListe + " " + kond.BezeichnungGruppe + " *";
                        break;
                    default:
                        Bezeichnung = kond.BezeichnungListe + " " + kond.BezeichnungGruppe;
                        break;
                }

                // neue Ebene
                short neweb = 0;

                // vorhande letzte Ebene suchen
                short pebene = LookupPrevEbene();

                // item Ebene vorhanden und ungleich
                var previt = GetPreviousItem();
                // Ebene becomes the highest of three values: the condition's own Ebene, the Ebene
                // of a directly preceding condition row of the same kind, and the last nonzero
                // Ebene before this row. Example: own 1 and a preceding same-kind row on 2 give 2,
                // so a condition never sits below an earlier level.
                if (previt != null)
                {
                    if (!(previt.Preisherkunft != PreisherkunftTyp.PosKonditionRechnungswirksam
                        && previt.Preisherkunft != PreisherkunftTyp.PosKonditionVerdeckt)
                        || previt.Preisherkunft == PreisherkunftTyp.PosKonditionRechnungsUnwirksam)
                    {
                        if (previt.Preisherkunft == this.Preisherkunft) neweb = previt.Ebene;
                    }
                }
                previt = null;
                this.Ebene = kond.Ebene;
                if (Ebene < neweb) this.Ebene = neweb;
                if (Ebene < pebene) this.Ebene = pebene;

                // Null amounts and rates count as 0.
                this.Betrag = kond.Betrag.GetValueOrDefault();
                this.Prozentsatz = kond.KonditionSatz.GetValueOrDefault();
                this.ProzentsatzManuell = this.Prozentsatz;
                this.Mengeneinheit = "%";
                this.Abzug = kond.Betrag.GetValueOrDefault();
                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }


        }

        public void InitBelegRabatt(PreisherkunftPosTypes posType, Int16 belegRabattIndex)
        {
            try
            {
                // Only 1, 2 and 3 are accepted: 0 raises ArgumentNullException, and any other
                // value raises ArgumentException.
                if (belegRabattIndex == 0) throw new ArgumentNullException("belegRabattIndex");
                if (belegRabattIndex < 1 || belegRabattIndex > 3) throw new ArgumentException("belegRabattIndex");

                Clear();
                _belegRabattIndex = belegRabattIndex;
                GridPosType = posType;

                this.Preisherkunft = PreisherkunftTyp.BelegRabatt;
                // Text and percentage come from the parent document's matching discount slot.
                // Since Clear reset Ebene to 0 and LookupPrevEbene never returns a negative value,
                // the row then always lands one Ebene above the last nonzero one, e.g. 2 after a
                // condition on Ebene 1.
                switch (_belegRabattIndex)
                {
                    case 1:
                        this.Bezeichnung = BelegPosition.Parent.Rabatttext1;
                        Prozentsatz = BelegPosition.Parent.Rabatt1;
                        break;
                    case 2:
                        this.Bezeichnung = BelegPosition.Parent.Rabatttext2;
                        Prozentsatz = BelegPosition.Parent.Rabatt2;
                        break;
                    case 3:
                        this.Bezeichnung = BelegPosition.Parent.Rabatttext3;
                        Prozentsatz = BelegPosition.Parent.Rabatt3;
                        break;
                }


                // Ebene bestimmen
                // alle oberen Ebenen sind immer vorher richtig vergeben worden oder Wert '0'
                Int16 prevlev = LookupPrevEbene();
                // alte Ebene kleiner als determinierte
                if (this.Ebene <= prevlev) { this.Ebene = (short)(prevlev + 1); };
                ProzentsatzManuell = this.Prozentsatz;
                Mengeneinheit = "%";
                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

        }

        public void InitBelegStaffelrabatt(PreisherkunftPosTypes posType, BelegStaffelrabatt staffelrabatt)
        {
            try
            {
                // Clear runs before the null check, so a null argument still leaves the row reset.
                Clear();
                // Anzeige: Letzter freier Wert

                if (staffelrabatt == null) throw new ArgumentNullException("staffelrabatt");
                this.BelegStaffelrabatt = staffelrabatt;
                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.BelegStaffelRabatt;
                Bezeichnung = staffelrabatt.Rabattart;

                // gleiche Ebene
                Int16 neweb = 0;

                // vorhande letzte Ebene suchen
                Int16 pebene = LookupPrevEbene();
                var previt = GetPreviousItem();

                // A follow-up staffel row reuses the Ebene of the staffel row before it, giving a
                // run one shared level. The first row of a run goes one level above the last
                // nonzero Ebene.
                if (previt != null && previt.Preisherkunft == PreisherkunftTyp.BelegStaffelRabatt) neweb = previt.Ebene;
                previt = null;

                if (neweb > 0) this.Ebene = neweb;
                else if (this.Ebene <= pebene) { this.Ebene = (short)(pebene + 1); }

                this.Betrag = staffelrabatt.Rabattwert;
                this.Prozentsatz = staffelrabatt.RabattProzent;
                this.ProzentsatzManuell = this.Prozentsatz;
                Mengeneinheit = "%";

                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public void InitPosEinkaufsPreis(PreisherkunftPosTypes posType)
        {
            try
            {
                // Betrag shows the per-unit VKMittlererEKPreis, while RecalcGesamtWert sets Gesamt
                // to that value times quantity; Abzug ends up 0.
                Clear();
                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosEinkaufspreis;
                Bezeichnung = "Einkaufspreis";
                Betrag = BelegPosition.VKMittlererEKPreis;
                Mengeneinheit = BelegPosition.Parent.Wkz;
                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }


        }
        public void InitPosRohertrag(PreisherkunftPosTypes posType)
        {
            try
            {
                // Betrag and Gesamt both come from the position's VKRoherloes rather than from the
                // chain.
                Clear();
                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosRohertrag;
                Bezeichnung = "Rohertrag";
                Betrag = BelegPosition.VKRoherloes;
                Mengeneinheit = BelegPosition.Parent.Wkz;
                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        public void InitPosErgebnis(PreisherkunftPosTypes posType)
        {
            try
            {
                decimal absValue = 0;

                Clear();
                GridPosType = posType;
                Preisherkunft = PreisherkunftTyp.PosErgebnis;
                Bezeichnung = "Rohertrag abzgl. rechnungsunw. Kond.";

                // Betrag subtracts the condition list's RechnungsUnwirksam amounts. Gesamt in
                // RecalcGesamtWert instead subtracts the Abzug of the matching grid rows, so the
                // two differ once a percentage there has been edited.
                if (this.Konditionen != null) absValue = this.Konditionen.Where(p => p.KonditionTyp == Constants.KonditionTyp.RechnungsUnwirksam)
                            .Sum(p => p.Betrag.GetValueOrDefault());

                Betrag = BelegPosition.VKRoherloes - absValue;
                Mengeneinheit = BelegPosition.Parent.Wkz;
                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }


        }

        public void InitBelegErgebnis(PreisherkunftPosTypes posType, Boolean v2)
        {
            try
            {
                Clear();
                GridPosType = posType;
                if (v2)
                {
                    this.Preisherkunft = PreisherkunftTyp.BelegErgebnis2;
                }
                else
                {
                    this.Preisherkunft = PreisherkunftTyp.BelegErgebnis;
                }

                decimal value = 0;

                // Sums over the whole list as it stands now, so all PosRohertrag or PosErgebnis
                // rows must be initialized before this row; RecalcGesamtWert repeats the same sum.
                if (this.Preisherkunft == PreisherkunftTyp.BelegErgebnis)
                {
                    this.Bezeichnung = "Gesamtergebnis (Rohertrag)";
                    value = _itemCollection.Where(p => p.Preisherkunft == PreisherkunftTyp.PosRohertrag).Sum(p => p.Gesamt);
                } else
                {
                    this.Bezeichnung = "Gesamtergebnis abzgl. rechn.-unw. Kond.";
                    value = _itemCollection.Where(p => p.Preisherkunft == PreisherkunftTyp.PosErgebnis).Sum(p => p.Gesamt);
                }

                Betrag = value;
                Mengeneinheit = BelegPosition.Parent.Wkz;
                RecalcAbzug();
                RecalcGesamtWert(GetItemIndex());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        public Int16 LookupPrevEbene()
        {
            try
            {
                // Returns the Ebene of the nearest earlier row of the same position whose Ebene is
                // above 0, or 0 when there is none; text and header rows are skipped through
                // GetPreviousItem.
                Int16 ebene = 0;
                PreisherkunftItemAccess itm = this;
                while ((itm = itm.GetPreviousItem()) != null)
                {
                    if (itm.Ebene > 0)
                    {
                        ebene = itm.Ebene;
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
        #endregion

        #region Private Member

        private void Clear()
        {
            // Resets the kind and every value field but keeps the company, position and list
            // links. Each Init method starts here, so no value from an earlier kind carries over.
            this.GridPosType = PreisherkunftPosTypes.None;
            Preisherkunft = PreisherkunftTyp.None;
            _betragManuell = 0;
            _prozentsatzManuell = 0;
            Bezeichnung = "";
            this.Ebene = 0;
            this.Prozentsatz = 0.0m;
            this.Betrag = 0.0m;
            Abzug = decimal.Zero;
            this.Gesamt = 0.0m;
            Mengeneinheit = "";
            Kondition = null;
            _belegRabattIndex = 0;
            BelegStaffelrabatt = null;
        }

        public Int32 GetItemIndex()
        {
            // Position in the owning list, found by IndexOf. Every Init passes it to
            // RecalcGesamtWert, and GetPreviousItem starts its walk from it.
            return _itemCollection.IndexOf(this);
        }

        #endregion

        public void ChangesToBeleg()
        {
            try
            {
                // Writes only when the edited value differs from the stored one, so an unchanged
                // row triggers no recalculation. Condition, cost and result rows write nothing.
                switch (Preisherkunft)
                {
                    case PreisherkunftTyp.None:
                        break;
                    case PreisherkunftTyp.PosPreis:
                        if (this.BelegPosition.Einzelpreis != this.BetragManuell)
                        {
                            this.BelegPosition.Einzelpreis = this.BetragManuell;
                            // The new price is also stored in the user field that InitPosPreis
                            // reads first, so a rebuilt grid shows the edited price instead of the
                            // list price.
                            this.BelegPosition.UserProperties["USER_KondEinzelPreis"].Value = this.BelegPosition.Einzelpreis; 
                            this.BelegPosition.GARRITIXProperties.IntegerValues["belnetorRemoveVerdeckteKonditionen"] = -1; // -1 nur EVK keine Kondi nnochmal holen
                            this.BelegPosition.Calculate();
                        }
                        break;
                    case PreisherkunftTyp.PosRabatt:
                        if (this.BelegPosition.Rabatt != this.ProzentsatzManuell)
                        {
                            this.BelegPosition.Rabatt = this.ProzentsatzManuell;
                            this.BelegPosition.Calculate();
                        }
                        break;
                    case PreisherkunftTyp.PosKonditionRechnungswirksam:
                    case PreisherkunftTyp.PosKonditionVerdeckt:
                    case PreisherkunftTyp.PosKonditionRechnungsUnwirksam:
                        if (Kondition == null) return;

                        break;
                    case PreisherkunftTyp.BelegRabatt:

                        if (_belegRabattIndex == 1 && BelegPosition.Parent.Rabatt1 != ProzentsatzManuell)
                        {
                            BelegPosition.Parent.Rabatt1 = ProzentsatzManuell;
                            // Document-level slots call Parent.Calculate with calcPos false,
                            // whereas position edits call BelegPosition.Calculate.
                            BelegPosition.Parent.Calculate(calcPos: false);
                        }
                        if (_belegRabattIndex == 2 && BelegPosition.Parent.Rabatt2 != ProzentsatzManuell)
                        {
                            BelegPosition.Parent.Rabatt2 = ProzentsatzManuell;
                            BelegPosition.Parent.Calculate(calcPos: false);
                        }
                        if (_belegRabattIndex == 3 && BelegPosition.Parent.Rabatt3 != ProzentsatzManuell)
                        {
                            BelegPosition.Parent.Rabatt3 = ProzentsatzManuell;
                            BelegPosition.Parent.Calculate(calcPos: false);
                        }
                        break;
                    case PreisherkunftTyp.BelegStaffelRabatt:
                        if (BelegStaffelrabatt == null) return;
                        if (BelegStaffelrabatt.RabattProzent != ProzentsatzManuell)
                        {
                            BelegStaffelrabatt.RabattProzent = ProzentsatzManuell;
                            BelegPosition.Parent.Calculate(calcPos: false);
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public PreisherkunftItemAccess GetPreviousItem()
        {
            try
            {
                // Document totals never have a predecessor, which keeps them out of every
                // position's chain.
                if (this.Preisherkunft == PreisherkunftTyp.BelegErgebnis || this.Preisherkunft == PreisherkunftTyp.BelegErgebnis2) return null;

                Int32 index = GetItemIndex();
                for (int i = index - 1; i >= 0; i--)
                {
                    if (i < 0) break;
                    PreisherkunftItemAccess itm = _itemCollection[i];
                    // The walk stops at the first row of another position, so chains never cross
                    // positions; Text and Gruppenkopf rows of the same position are skipped.
                    if (itm.BelegPosition != BelegPosition) break;
                    if (itm.GridPosType != PreisherkunftPosTypes.Text && itm.GridPosType != PreisherkunftPosTypes.Gruppenkopf) return itm;
                }
                return null;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }

}
