/*
 * Works out unit prices and discounts for document positions, then writes them back to the
 * position and recalculates it. AktualisiereEinzelpreis and AktualisiereRabatt start from a
 * BelegPosition. Each picks the date the price lookup uses (Liefertermin or Belegdatum, as a
 * Mandant setting decides) and derives its calendar week. It then calls EinzelPreisErweitert or
 * RabattErweitert, and for a non-negative result it sets the position fields and calls Calculate.
 * Both pricing methods combine the standard VK or EK helpers with the Sonderpreise or
 * Sonderrabatte queries. Integer flags stored per position in GARRITIXProperties mark a running
 * recalculation, so a nested call for the same position returns at once. Head positions of a bill
 * of material also price their components through the collection overload, which walks the tree
 * recursively.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.ErwKundLiefPflege.ErwPreiserfassung;
using belnetor.Sage100.Integration.Data;
using static belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.abaEnum;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.BusinessLogic
{
    /// <summary>
    /// Needs the Mandant constructor: the parameterless one leaves every field null, while each
    /// pricing method reads _mandant.
    /// </summary>
    public class PreiserfassungManager
    {
        #region Felder

        /// <summary>
        /// Supplies the Mandant settings, the Artikel and Preislisten entities, and the connection
        /// and transaction passed to the Sonder queries.
        /// </summary>
        private readonly Mandant _mandant;
        /// <summary>
        /// Created empty by the Mandant constructor and exposed through Errors.
        /// </summary>
        private readonly ApplicationStateInfo _errors;
        /// <summary>
        /// Price input mode, read once at construction and passed as a short to both the
        /// Sonderpreise and the Sonderrabatte query, for sales and purchase positions alike.
        /// </summary>
        private readonly EingabePreis _manPropEingabePreis;

        #endregion Felder

        #region Eigenschaften

        public ApplicationStateInfo Errors
        {
            get { return _errors; }
        }

        #endregion Eigenschaften

        #region Konstruktoren

        /// <summary>
        /// Standardkonstruktor
        /// </summary>
        public PreiserfassungManager() { }

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="mandant">Mandant</param>
        public PreiserfassungManager(Mandant mandant)
        {
            _mandant = mandant;
            _errors = new ApplicationStateInfo();
            // The stored setting is turned into an int before the cast, and it is read only here,
            // so a later change of the setting is not seen by this instance.
            _manPropEingabePreis = (EingabePreis)ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue((int)MandantProperties.Allgemein.EingabePreisVk));
        }

        #endregion Konstruktoren

        #region Methoden
        /// <summary>
        /// aktualisiert den Rabatt
        /// </summary>
        /// <param name="position">Position</param>
        /// <param name="forceRefresh">Rabatt erzwingen</param>
        public void AktualisiereRabatt(BelegPosition position, bool forceRefresh)
        {
            // Re-entrancy guard: the flag is created as 0 on first use, and while it holds 1 the
            // method returns at once. Example: during the Calculate call below the flag is 1, so a
            // nested AktualisiereRabatt for the same position stops at this check instead of
            // fetching the discount again.
            if (!position.GARRITIXProperties.ExistParameter("BelnetorNoErwPreiserfassungRabattRecalc"))
                position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"] = ConversionHelper.ToInt32(false);
            if (ConversionHelper.ToBoolean(position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"]))
                return;
            // keine Preisermittlung bei Referenzbelegen außer es wird etwas zum Beleg hinzugefügt (forceRefresh).
            if (position.Parent.HandleReferenzbeleg > 0 && !forceRefresh)
                return;

            // Date used for the lookup starts as the delivery date, and the Mandant setting for EK
            // or VK positions can switch it to the document date.
            DateTime liefertermin = position.Liefertermin;

            BasisDatumErmittlungPreis getBasisDatumErmittlungPreis;
            // Einkauf positions read the EK setting, and every other Erfassungsart reads the VK
            // setting.
            if (position.Erfassungsart == Erfassungsart.Einkauf)
                getBasisDatumErmittlungPreis = (BasisDatumErmittlungPreis)ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue((int)MandantProperties.Allgemein.BasisDatumErmittlungPreisEk));
            else
                getBasisDatumErmittlungPreis = (BasisDatumErmittlungPreis)ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue((int)MandantProperties.Allgemein.BasisDatumErmittlungPreisVk));
            if (getBasisDatumErmittlungPreis == BasisDatumErmittlungPreis.Belegdatum)
                liefertermin = position.Parent.Belegdatum;

            // Calendar week of the chosen date, numbered per DIN 1355, which the Sonderrabatte
            // query receives next to the date itself.
            int kalenderwoche = CalendarWeekDIN1355.FromDate(liefertermin).ToInt32;

            // Returns -1 when the article is not discountable or no special discount matches, and
            // otherwise the rounded special rate.
            decimal rabatt = RabattErweitert(position.Parent.A0Konto,
                                            position.Erfassungsart,
                                            position.Artikelgruppe,
                                            position.Hauptartikelgruppe,
                                            position.Vaterartikelgruppe,
                                            position.Artikelnummer,
                                            position.AuspraegungsHandle,
                                            position.MengeBasis,
                                            kalenderwoche,
                                            liefertermin,
                                            position.UmrechnungsfaktorHandelME,
                                            position.VKUmrechnungsfaktorVerpackungsME,
                                            position.UmrechnungsfaktorHandelME,
                                            position.Parent.HatBruttopreise,
                                            position.Mengeneinheit);

            // A negative result leaves Rabatt unchanged and skips Calculate.
            if (rabatt < 0)
                return;

            //Recalculate query for prevent a loop was the order of operations
            position.Rabatt = rabatt;
            // The flag is set only around Calculate, so any call to this method for the same
            // position during the recalculation stops at the guard. It is then reset to 0 so that
            // the next change is handled again.
            position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"] = ConversionHelper.ToInt32(true);
            position.Calculate();
            position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungRabattRecalc"] = ConversionHelper.ToInt32(false);
        }
    

        /// <summary>
        /// aktualisiert den Einzelpreis
        /// </summary>
        /// <param name="position">Position</param>
        ///  <param name="forceRefresh">Einzelpreis erzwingen</param>
        public void AktualisiereEinzelpreis(BelegPosition position, bool forceRefresh)
        {
            // Same guard pattern as for the discount but with its own flag, so the price
            // recalculation and the discount recalculation each block only themselves.
            if (!position.GARRITIXProperties.ExistParameter("BelnetorNoErwPreiserfassungEinzelpreisRecalc"))
                position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"] = ConversionHelper.ToInt32(false);
            if (ConversionHelper.ToBoolean(position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"]))
                return;
            // keine Preisermittlung bei Referenzbelegen außer es wird etwas zum Beleg hinzugefügt (forceRefresh).
            if (position.Parent.HandleReferenzbeleg > 0 && !forceRefresh)
                return;
            // A price the user entered by hand is kept as it is.
            if (position.IstEinzelpreisManuell)
                return;

            // Same choice of date as in AktualisiereRabatt.
            DateTime liefertermin = position.Liefertermin;

            BasisDatumErmittlungPreis getBasisDatumErmittlungPreis;
            if (position.Erfassungsart == Erfassungsart.Einkauf)
                getBasisDatumErmittlungPreis = (BasisDatumErmittlungPreis)ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue((int)MandantProperties.Allgemein.BasisDatumErmittlungPreisEk));
            else
                getBasisDatumErmittlungPreis = (BasisDatumErmittlungPreis)ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue((int)MandantProperties.Allgemein.BasisDatumErmittlungPreisVk));
            if (getBasisDatumErmittlungPreis == BasisDatumErmittlungPreis.Belegdatum)
                liefertermin = position.Parent.Belegdatum;

            int kalenderwoche = CalendarWeekDIN1355.FromDate(liefertermin).ToInt32;

            // nks and the price unit start from the position and are passed by ref.
            // EinzelPreisErweitert may replace them with the precision of a price list, or with a
            // price unit of 1 after a unit conversion.
            short nks = position.EinzelpreisNks;
            short preiseinheit = (short)position.Preiseinheit;
            decimal einzelpreis = EinzelPreisErweitert(position.Parent.A0Konto,
                                                        position.Erfassungsart,
                                                        position.Artikelgruppe,
                                                        position.Hauptartikelgruppe,
                                                        position.Vaterartikelgruppe,
                                                        position.Artikelnummer,
                                                        position.AuspraegungsHandle,
                                                        position.MengeBasis,
                                                        position.Mengenart,
                                                        kalenderwoche,
                                                        liefertermin,
                                                        position.UmrechnungsfaktorHandelME,
                                                        position.VKUmrechnungsfaktorVerpackungsME,
                                                        position.UmrechnungsfaktorHandelME,
                                                        ref nks,
                                                        position.Parent.HatBruttopreise,
                                                        ref preiseinheit,
                                                        position.Preisquotient,
                                                        position.Mengeneinheit);

            // A negative result leaves price, decimals and price unit untouched, while a 0 is
            // written like any other price.
            if (einzelpreis < 0)
                return;

            position.Einzelpreis = einzelpreis;
            position.EinzelpreisNks = nks;
            position.Preiseinheit = preiseinheit;

            // Bill-of-material head positions also price their components, but only once. The flag
            // starts at 0, the first pass prices the components, and the flag is then set to 1 and
            // not reset in this method, so later recalculations of this position keep the
            // component prices.
            if (position.Stuecklistentyp == Stuecklistentyp.Stuecklistenartikel)
            {
                if (!position.GARRITIXProperties.ExistParameter("abaErwPreiserfassungNoStuecklisteCalc"))
                    position.GARRITIXProperties.IntegerValues["abaErwPreiserfassungNoStuecklisteCalc"] = ConversionHelper.ToInt32(false);
                if (!ConversionHelper.ToBoolean(position.GARRITIXProperties.IntegerValues["abaErwPreiserfassungNoStuecklisteCalc"]))
                    AktualisiereEinzelpreis(position.Stueckliste, kalenderwoche, liefertermin);
                position.GARRITIXProperties.IntegerValues["abaErwPreiserfassungNoStuecklisteCalc"] = ConversionHelper.ToInt32(true);
            }
            // Guard flag around Calculate, as in the discount method.
            position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"] = ConversionHelper.ToInt32(true);
            position.Calculate();
            position.GARRITIXProperties.IntegerValues["BelnetorNoErwPreiserfassungEinzelpreisRecalc"] = ConversionHelper.ToInt32(false);
        }

        /// <summary>
        /// Aktualisiert den Einzelpreis einer Stückliste
        /// </summary>
        /// <param name="stuecklisteCol">Collection der Stücklisten</param>
        /// <param name="kalenderwoche">Kalenderwoche</param>
        /// <param name="datum">Datum</param>
        public void AktualisiereEinzelpreis(BelegStuecklisteCollection stuecklisteCol, int kalenderwoche, DateTime datum)
        {
            // Walks the component tree depth first: nested bill-of-material items recurse into
            // their own collection, and leaf items get a price.
            foreach (BelegStueckliste item in stuecklisteCol)
            {
                if (item.Stuecklistentyp == Stuecklistentyp.Stuecklistenartikel)
                {
                    //Stückliste
                    AktualisiereEinzelpreis(item.Stuecklisten, kalenderwoche, datum);
                }
                else
                {
                    //Stücklistenartikel
                    short nks = item.EinzelpreisNks;
                    // The price unit starts from the owning position, not from the component.
                    short preiseinheit = (short)item.Parent.Preiseinheit;
                    // Account, gross-price flag, Erfassungsart, Mengenart, Preisquotient and
                    // Mengeneinheit come from the owning position and its document. All three
                    // conversion factors are passed as 0, and the date and week are those chosen
                    // for the head position.
                    decimal einzelpreis = EinzelPreisErweitert(item.Parent.Parent.A0Konto,
                                                               item.Parent.Erfassungsart,
                                                               item.Artikelgruppe,
                                                               item.Hauptartikelgruppe,
                                                               item.Vaterartikelgruppe,
                                                               item.Artikelnummer,
                                                               item.AuspraegungsHandle,
                                                               item.MengeBasisLoad,
                                                               item.Parent.Mengenart,
                                                               kalenderwoche,
                                                               datum,
                                                               0,
                                                               0,
                                                               0,
                                                               ref nks,
                                                               item.Parent.Parent.HatBruttopreise,
                                                               ref preiseinheit,
                                                               item.Parent.Preisquotient,
                                                               item.Parent.Mengeneinheit);

                    // A negative result skips just this component, and the loop goes on with the
                    // next one.
                    if (einzelpreis < 0)
                        continue;

                    item.Einzelpreis = einzelpreis;
                    item.EinzelpreisNks = nks;
                    item.Preiseinheit = preiseinheit;
                }
            }
        }

        /// <summary>
        /// Ermittelt den Einzelpreis
        /// </summary>
        /// <param name="a0Konto">AdressNr.</param>
        /// <param name="erfassungsart">Erfassungsart</param>
        /// <param name="artikelgruppe">Artikelgruppe</param>
        /// <param name="hauptartikelgruppe">Hauptartikelgruppe</param>
        /// <param name="vaterartikelgruppe">Vaterartikelgruppe</param>
        /// <param name="artikelnummer">Artikelnummer</param>
        /// <param name="auspraegungId">Ausprägung</param>
        /// <param name="mengeBasis">Menge</param>
        /// <param name="mengenArt">Mengenart</param>
        /// <param name="kalenderwoche">Kalenderwoche</param>
        /// <param name="datum">Datum</param>
        /// <param name="umrechnungsfaktorVKME">Umrechnungsfaktor VK/ME (1 = nicht vorhanden)</param>
        /// <param name="umrechnungsfaktorVPVKME">Umrechnungsfaktor VP/VKME (0 = nicht vorhanden)</param>
        /// <param name="umrechnungsfaktorEKME">Umrechungsfaktor EK/ME (0 = nicht vorhanden)</param>
        /// <param name="nks">Nachkommastellen</param>
        /// <param name="bruttopreis">Bruttopreis</param>
        /// <param name="preiseinheit">Preiseinheit</param>
        /// <param name="preisquotient">Preisquotient</param>
        /// <param name="mengeneinheit">Mengeneinheit</param>
        /// <returns>Einzelpreis, oder -1 wenn nichts ermittelt wurde</returns>
        public decimal EinzelPreisErweitert(string a0Konto,
                                            Erfassungsart erfassungsart,
                                            string artikelgruppe,
                                            string hauptartikelgruppe,
                                            string vaterartikelgruppe,
                                            string artikelnummer,
                                            int auspraegungId,
                                            decimal mengeBasis,
                                            ArtikelMengenart mengenArt,
                                            int kalenderwoche,
                                            DateTime datum,
                                            decimal umrechnungsfaktorVKME,
                                            decimal umrechnungsfaktorVPVKME,
                                            decimal umrechnungsfaktorEKME,
                                            ref short nks,
                                            bool bruttopreis,
                                            ref short preiseinheit,
                                            int preisquotient,
                                            string mengeneinheit)
        {
            // The article record is needed further down only for its VK price unit, when a special
            // price must be converted.
            ArtikelItem artikelItem = _mandant.MainDevice.Entities.Artikel.GetItem(artikelnummer, _mandant.Id);

            // sAnrNr receives the price list found by the VK lookup. The purchase branch does not
            // set it, so purchase lookups reach the Sonderpreise query with 0.
            int sAnrNr = 0;
            decimal einzelpreis = 0;
            string sWaehrIso = "";
            bool istRabattmengeGueltig = false;

            decimal ekBasisEinzelpreis = 0;

            // Auftrag uses the sales helpers, and every other Erfassungsart goes through the
            // purchase branch.
            if (erfassungsart == Erfassungsart.Auftrag)
            {
                // Ermittlung ohne Standardpreis

                if (ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue((int)MandantProperties.Allgemein.StandardPreisBeachtenVk)) == 0)
                {
                    // The standard VK price is looked up only when StandardPreisBeachtenVk is 0.
                    // Otherwise einzelpreis stays 0, and only a special price can supply a value.
                    Renlarex.OfficeLine.Wawi.Basic.Preise.GetVKEinzelpreis(_mandant,
                                                         artikelnummer,
                                                         auspraegungId,
                                                         a0Konto,
                                                         datum,
                                                         mengeBasis,
                                                         ref einzelpreis,
                                                         ref sAnrNr,
                                                         ref sWaehrIso,
                                                         bruttopreis,
                                                         ref istRabattmengeGueltig,
                                                         ref nks);

                    // Trade-unit positions: the price is converted with the VK factor and divided
                    // by preisquotient, and Preiseinheit is set to 1 so the result is a price per
                    // single unit.
                    if (mengenArt == ArtikelMengenart.Handelsmenge)
                    {
                        einzelpreis = ArtikelMengen.Transform(einzelpreis, umrechnungsfaktorVKME, false, nks, 0);
                        einzelpreis = (einzelpreis / preisquotient).ToDecimal();
                        preiseinheit = (short)1;
                    }
                    // Packaging-unit positions divide by preisquotient first and then convert with
                    // the VP/VK factor, the reverse order of the trade-unit case.
                    if (mengenArt == ArtikelMengenart.Verpackungsmenge)
                    {
                        einzelpreis = (einzelpreis / preisquotient).ToDecimal();
                        preiseinheit = (short)1;
                        einzelpreis = ArtikelMengen.Transform(einzelpreis, umrechnungsfaktorVPVKME, true, nks, 0);
                    }
                }
            }
            else
            { // Bestellung
                // Ermittlung ohne Standardpreis
                if (ConversionHelper.ToInt32(_mandant.PropertyManager.GetValue((int)MandantProperties.Allgemein.StandardPreisBeachtenEk)) == 0)
                {
                    // The helper's last ref argument is filled from preiseinheit and written back
                    // to it, so the helper's output becomes the caller's price unit.
                    int handlePreisliste2 = preiseinheit.ToInt32();
                    Renlarex.OfficeLine.Wawi.Basic.Preise.GetEKEinzelpreis(_mandant, artikelnummer, auspraegungId, a0Konto, mengeBasis, ref einzelpreis, ref ekBasisEinzelpreis, ref handlePreisliste2);
                    preiseinheit = (short)handlePreisliste2;

                    // On the purchase side only the trade unit is converted, and other Mengenarten
                    // keep the price as returned.
                    if (mengenArt == ArtikelMengenart.Handelsmenge)
                    {
                        einzelpreis = ArtikelMengen.Transform(einzelpreis, umrechnungsfaktorVKME, false, nks, 0);
                        einzelpreis = (einzelpreis / preisquotient).ToDecimal();
                        preiseinheit = (short)1;
                    }
                }
            }
            // Wenn kein gültiger Preis gefunden wurde, aber in der Position eine Preisliste angegeben wird,
            // dann benutze diese für die Rundung
            if (einzelpreis == 0 && sAnrNr != 0)
            {
                // Uses the precision of the price list found by the VK lookup, and a value of 255
                // leaves nks as it was.
                PreislistenItem preislistenItem = _mandant.MainDevice.Entities.Preislisten.GetItem(_mandant.Id, sAnrNr);

                if (preislistenItem != null)
                {
                    if (preislistenItem.DezimalstellenPreisValue != 255)
                        nks = preislistenItem.DezimalstellenPreisValue;
                }
            }

            // Special prices are queried with price list, quantity, week, date, account, article
            // groups and conversion factors, inside the Mandant's current connection and
            // transaction.
            IEnumerable<SonderpreiseItem> sonderpreiseItemList =
                SonderpreiseData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, (short)_manPropEingabePreis, sAnrNr,
                                     artikelnummer, auspraegungId,
                                     mengeBasis, kalenderwoche, datum, a0Konto, (short)erfassungsart,
                                     artikelgruppe, hauptartikelgruppe, vaterartikelgruppe,
                                     umrechnungsfaktorVKME, umrechnungsfaktorVPVKME, umrechnungsfaktorEKME, mengeneinheit);

            // Without a special price the standard result is returned, which is 0 when no standard
            // lookup ran or nothing was found.
            if (!sonderpreiseItemList.Any())
                return einzelpreis;



            // Only the first entry the query returns is used.
            SonderpreiseItem sonderpreisItem = sonderpreiseItemList.FirstOrDefault();
            // A special price defined for a different Mengenart than the position's, and not for
            // Alle, is recomputed from its basis price. Otherwise its Einzelpreis is taken as it
            // is, with null becoming 0. Example: an entry for Basismenge, a position in
            // Handelsmenge on an Auftrag, a basis price of 2.50 and a VK factor of 12 give 30.00.
            if (sonderpreisItem.MengeArt != (int)mengenArt && sonderpreisItem.MengeArt != (int)ArtikelMengenart.Alle)
                einzelpreis = CalculateEinzelpreisMengenart(sonderpreisItem, erfassungsart, umrechnungsfaktorVKME, umrechnungsfaktorVPVKME, umrechnungsfaktorEKME, mengenArt, artikelItem.PreiseinheitVKValue, nks);
            else
                einzelpreis = sonderpreisItem.Einzelpreis ?? 0;

            return einzelpreis;
        }

        /// <summary>
        /// Ermittelt den Rabatt
        /// </summary>
        /// <param name="a0Konto">AdressNr.</param>
        /// <param name="erfassungsart">Erfassungsart</param>
        /// <param name="artikelgruppe">Artikelgruppe</param>
        /// <param name="hauptartikelgruppe">Hauptartikelgruppe</param>
        /// <param name="vaterartikelgruppe">Vaterartikelgruppe</param>
        /// <param name="artikelnummer">Artikelnummer</param>
        /// <param name="auspraegungId">Ausprägung</param>
        /// <param name="mengeBasis">Menge</param>
        /// <param name="kalenderwoche">Kalenderwoche</param>
        /// <param name="datum">Datum</param>
        /// <param name="umrechnungsfaktorVKME">Umrechnungsfaktor VK/ME (1 = nicht vorhanden)</param>
        /// <param name="umrechnungsfaktorVPVKME">Umrechnungsfaktor VP/VKME (0 = nicht vorhanden)</param>
        /// <param name="umrechnungsfaktorEKME">Umrechnungsfaktor EK/ME (0 = nicht vorhanden)</param>
        /// <param name="bruttopreis">Artikel ist ein Bruttopreis</param>
        /// <param name="mengeneinheit">Mengeneinheit</param>
        /// <returns>Rabatt, oder -1 wenn nichts ermittelt wurde</returns>
        public decimal RabattErweitert(string a0Konto,
                                       Erfassungsart erfassungsart,
                                       string artikelgruppe,
                                       string hauptartikelgruppe,
                                       string vaterartikelgruppe,
                                       string artikelnummer,
                                       int auspraegungId,
                                       decimal mengeBasis,
                                       int kalenderwoche,
                                       DateTime datum,
                                       decimal umrechnungsfaktorVKME,
                                       decimal umrechnungsfaktorVPVKME,
                                       decimal umrechnungsfaktorEKME,
                                       bool bruttopreis,
                                       string mengeneinheit)
        {
            // The article record supplies the discountable flag, which decides whether any
            // discount is returned.
            ArtikelItem artikelItem = _mandant.MainDevice.Entities.Artikel.GetItem(artikelnummer, _mandant.Id);

            int sAnrNr = 0;
            decimal rabattsatz = 0;
            bool istRabattmengeGueltig = true;
            bool istRabattfaehig = artikelItem.IstRabattfaehig;

            // Neuer Einzelpreis wird ermittelt, da es möglich ist, einen Rabatt anhand des Einzelpreises
            // zu berechnen
            decimal einzelpreis = 0;
            string sWaehrIso = "";
            short nks = 0;

            // Only used as an output slot for the EK helper.
            int handlePreisliste = 0;
            
            // Sales positions fetch the standard rate and price, and these calls fill sAnrNr for
            // the Sonderrabatte query. istRabattfaehig goes to GetVKEinzelpreis by ref, so the
            // value it holds after that call decides the check below.
            if (erfassungsart == Erfassungsart.Auftrag)
            {
                Renlarex.OfficeLine.Wawi.Basic.Preise.GetVKRabattsatz(_mandant, artikelnummer, auspraegungId, a0Konto, datum, mengeBasis, ref rabattsatz, ref sAnrNr, ref istRabattmengeGueltig);
                Renlarex.OfficeLine.Wawi.Basic.Preise.GetVKEinzelpreis(_mandant, artikelnummer, auspraegungId, a0Konto, datum, mengeBasis, ref einzelpreis, ref sAnrNr, ref sWaehrIso, bruttopreis, ref istRabattfaehig, ref nks);
            }
            else // Bestellung
            {
                // The purchase branch leaves sAnrNr at 0 for the Sonderrabatte query.
                Renlarex.OfficeLine.Wawi.Basic.Preise.GetEKEinzelpreis(_mandant, artikelnummer, auspraegungId, a0Konto, mengeBasis, ref einzelpreis, ref rabattsatz, ref handlePreisliste);
            }

            // For an article that is not discountable, -1 tells AktualisiereRabatt to keep the
            // current discount.
            if (!istRabattfaehig)
                return -1;

            // Uses the same filters as the special price query.
            IEnumerable<SonderrabatteItem> sonderrabatteItemList = SonderrabatteData.Get(_mandant.MainDevice.RealConnection(),_mandant.MainDevice.RealTransaction(), 
                                                                                         _mandant.Id, (short)_manPropEingabePreis, sAnrNr, artikelnummer, 
                                                                                         auspraegungId, mengeBasis, kalenderwoche, datum, a0Konto,
                                                                                         (short)erfassungsart, artikelgruppe, hauptartikelgruppe, vaterartikelgruppe,
                                                                                         umrechnungsfaktorVKME, umrechnungsfaktorVPVKME, umrechnungsfaktorEKME, mengeneinheit);

            // When no special discount matches, the result is also -1.
            if (!sonderrabatteItemList.Any())
                return -1;

            SonderrabatteItem sonderrabatteItem = sonderrabatteItemList.FirstOrDefault();
            // Only the first entry counts. Its rate is rounded to two decimals with halves away
            // from zero, so 12.345 becomes 12.35, and a negative rate would then be ignored by
            // AktualisiereRabatt.
            rabattsatz = Math.Round(sonderrabatteItem.Rabatt.Value, 2, MidpointRounding.AwayFromZero);
            return rabattsatz;

        }

        /// <summary>
        /// Converts a special price's basis-unit price to the position's Mengenart. Example: a
        /// basis price of 2.50 in Verpackungsmenge on an Auftrag, with a VK factor of 12 and a
        /// VP/VK factor of 10, gives 2.50 × 120 = 300.00.
        /// </summary>
        private static decimal CalculateEinzelpreisMengenart(SonderpreiseItem sonderpreisItem, Erfassungsart erfassungsart, decimal umrechnungsfaktorVK, decimal umrechnungsfaktorVPVK, decimal umrechnungsfaktorEK, ArtikelMengenart posMengenart, short preiseinheitVK, short nks)
        {
            decimal einzelpreis = 0;

            // The basis price the entry gives for this Erfassungsart.
            decimal einzelpreisBasis = sonderpreisItem.EinzelpreisBasis((int)erfassungsart);
            switch (posMengenart)
            {
                case ArtikelMengenart.Basismenge:
                    einzelpreis = einzelpreisBasis;
                    break;

                // For the trade unit, sales use the VK factor and Einkauf the EK factor, and any
                // other Erfassungsart keeps 0.
                case ArtikelMengenart.Handelsmenge:
                    {
                        if (erfassungsart == Erfassungsart.Auftrag)
                            einzelpreis = einzelpreisBasis * umrechnungsfaktorVK;
                        else if (erfassungsart == Erfassungsart.Einkauf)
                            einzelpreis = einzelpreisBasis * umrechnungsfaktorEK;
                        break;
                    }

                // The packaging unit is converted only for Auftrag, and for other Erfassungsarten
                // the result stays 0.
                case ArtikelMengenart.Verpackungsmenge:
                    if (erfassungsart == Erfassungsart.Auftrag)
                        einzelpreis = einzelpreisBasis * (umrechnungsfaktorVK * umrechnungsfaktorVPVK);
                    break;
            }

            return einzelpreis;
        }

        #endregion Methoden
    }
}
