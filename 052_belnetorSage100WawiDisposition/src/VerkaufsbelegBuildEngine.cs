/*
 * Builds one sales document per default customer and site from the current user's changed
 * disposition statistics rows, saves the documents and marks the rows as handled. Init loads those
 * rows. Prepare skips rows whose site has no default customer or whose article is not a sales
 * article, and places each remaining row's quantity on its document, split over framework-contract
 * positions. Executing saves the documents. Each article line carries a link to its source row,
 * which Executing uses to write either the save error or the done state back to that row.
 */
using belnetor.Disposition;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Rahmenvertrag;
using belnetor.Sage100.Integration.Standort.Data;
using belnetor.Shared.Data;
using ArtikelItem = Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem;
using belnetor.Shared.Tools;
using Renlarex.Base.Core.Collections;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Disposition
{
    public class VerkaufsbelegBuildEngine : BuildEngine
    {
        /// <summary>
        /// Keyed by customer account and site joined with "::"; one sales document per key, filled
        /// by Prepare and saved by Executing.
        /// </summary>
        private readonly Dictionary<string, Beleg> _abfBelege = new Dictionary<string, Beleg>();
        public string _kennzeichen;

        #region Private-Methoden

        /// <summary>
        /// Returns the cached document for this customer and site, or creates one with the document
        /// code from Prepare and the base class's date and year. An unknown customer account throws
        /// with the document's error summary.
        /// </summary>
        private Beleg GetBeleg(DisArtikelStatistikBenutzer item, string kunde)
        {
            if (_abfBelege.ContainsKey(kunde + "::" + item.Standort))
                return _abfBelege[kunde + "::" + item.Standort];

            Beleg beleg = new Beleg(Man, Erfassungsart.Verkauf);
            beleg.Initialize(_kennzeichen, AppDate, AppYear);
            beleg.Bearbeiter = Man.Benutzer.Name;
            if (!beleg.SetKonto(kunde, false))
                throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());
            beleg.A0Matchcode = Man.MainDevice.Entities.Kontokorrent.GetItem(beleg.A0Konto, Man.Id).Matchcode;
            beleg.Fremdwaehrungskurs = Man.WaehrungsManager.GetWaehrung(beleg.Wkz).GetRate(Man.Id, beleg.Periode, WaehrungskursTyp.Verkauf);
            beleg.RefreshSepaMandat(true, false);
            beleg.Bag.ShortValues["belnetorSilentMode"] = -1;
            beleg.Bag.ShortValues["belnetorAutoverarbeiten"] = -1;
            beleg.UserProperties["USER_Standort"].Value = item.Standort;
            _abfBelege.Add(kunde + "::" + item.Standort, beleg);
            return beleg;
        }

        /// <summary>
        /// The row's Disponieren quantity (zero when null) is spread over contract positions with
        /// quantity left, each preceded by a comment line with the contract text, and any rest
        /// becomes a line without contract. Example: 30 to dispose and one non-overbookable
        /// contract with 20 left give a 20 line at the contract price, then a free 10 line. With
        /// zero to dispose and no contract, no line is added; with a contract, a comment line and a
        /// zero line are added before the loop stops.
        /// </summary>
        private void AddBelegPosition(Beleg beleg, DisArtikelStatistikBenutzer item, ArtikelItem artItem, Standort standort)
        {
            List<RahmenPosRefItem> rahmenPositionen = RahmenvertragManager.GetRahmenReferences(Man,
                                                                beleg.Erfassungsart,
                                                                beleg.A0Konto,
                                                                item.Artikelnummer,
                                                                item.AuspraegungID,
                                                                beleg.Belegdatum,
                                                                item.Disponieren.GetValueOrDefault());
            decimal verbleibendeMenge = item.Disponieren.GetValueOrDefault();
            foreach (RahmenPosRefItem rr in rahmenPositionen.Where(rr => rr.MengeBasis > 0))
            {
                BelegPosition posRahmen = new BelegPosition(beleg);
                posRahmen.Positionstyp = Positionstyp.Kommentar;
                posRahmen.Langtext = RahmenvertragData.SynchRahmenVertragText(rr.Rahmenvertrag.Rahmenvertragstext, null, rr.Rahmenvertrag);
                posRahmen.LangtextHtml = BelegFunctions.AddHtmlTagToString(posRahmen.Langtext);
                posRahmen.LangtextRtf = ConversionHelper.HtmlToRtf(posRahmen.LangtextHtml);
                beleg.Positionen.Add(posRahmen);

                // Takes the whole remainder when it fits or the contract is overbookable
                // (Ueberbuchbar -1), else the contract's remaining quantity.
                decimal menge = verbleibendeMenge <= rr.MengeBasis || rr.Rahmenvertrag.Ueberbuchbar.GetValueOrDefault() == -1 ? verbleibendeMenge : rr.MengeBasis;
                BelegPosition pos = GetBelegPosition(beleg, item, artItem, menge, standort);
                beleg.Positionen.Add(pos);
                pos.RahmenvertragsHandle = rr.RahmenId;
                pos.RahmenvertragPositionsHandle = rr.RahmenPosId;
                pos.Einzelpreis = rr.Rahmenvertrag.Rahmenpreis.GetValueOrDefault();
                pos.IstEinzelpreisManuell = true;
                if (rr.Rahmenvertrag.UserDefinedFields.Contains("USER_Rabatt"))
                {
                    decimal rabatt = ConversionHelper.ToDecimal(rr.Rahmenvertrag.UserDefinedFields["USER_Rabatt"].Value);
                    if (rabatt > 0)
                        pos.Rabatt = rabatt;
                }
                BelegPositionExt.UpdateVorgangsReferenzen(pos);
                pos.Calculate();

                verbleibendeMenge -= menge;

                if (verbleibendeMenge <= 0)
                {
                    break;
                }
            }

            if (verbleibendeMenge > 0)
            {
                BelegPosition pos = GetBelegPosition(beleg, item, artItem, verbleibendeMenge, standort);
                beleg.Positionen.Add(pos);
                pos.Calculate();
            }
        }

        /// <summary>
        /// Builds an article line and takes the site's storage location if the site lists the
        /// article and variant with a positive location id. Without a contract handle, it looks up
        /// the sales price and discount for customer, date and quantity.
        /// </summary>
        private BelegPosition GetBelegPosition(Beleg beleg, DisArtikelStatistikBenutzer item, ArtikelItem artItem, decimal mengeBasis, Standort standort)
        {
            BelegPosition pos = new BelegPosition(beleg);
            pos.Initialize(Positionstyp.Artikel);
            pos.SetArtikel(item.Artikelnummer, item.AuspraegungID);
            pos.MengeBasis = mengeBasis;
            pos.RefreshMenge(true, 0);
            if (standort.Artikel.Exists(a => a.Artikelnummer == item.Artikelnummer && a.AuspraegungID == item.AuspraegungID && a.PlatzID > 0))
            {
                StandortArtikel standortArt = standort.Artikel.FirstOrDefault(a => a.Artikelnummer == item.Artikelnummer && a.AuspraegungID == item.AuspraegungID && a.PlatzID > 0);
                string lagerplatzKbz = LagerData.LagerplatzToKurzbezeichnung(Man, standortArt.PlatzID.GetValueOrDefault());
                pos.SetLagerplatz(standortArt.PlatzID.GetValueOrDefault(), lagerplatzKbz);
            }

            if (pos.RahmenvertragsHandle <= 0)
            {
                decimal einzelpreis;
                decimal rabatt;
                einzelpreis = 0;
                rabatt = 0;
                int preiseinheit = 0;
                string wkz = beleg.Wkz;
                bool belegPreiseBrutto = beleg.HatBruttopreise;
                bool istRabattfaehig = artItem.IstRabattfaehig;
                short WGAZeilenNr = 0;
                bool istStaffelPosition = false;

                // Price and discount are set only when their lookup returns true; otherwise the
                // line keeps its current value. Both lookups share preiseinheit and use pos.Menge,
                // which RefreshMenge derived from the base quantity.
                if (Renlarex.OfficeLine.Wawi.Basic.Preise.GetVKEinzelpreis(Man,
                    pos.Artikelnummer, pos.AuspraegungsHandle, beleg.A0Konto, beleg.Belegdatum, pos.Menge, ref einzelpreis, ref preiseinheit, ref wkz,
                    belegPreiseBrutto, ref istRabattfaehig, ref WGAZeilenNr))
                    pos.Einzelpreis = einzelpreis;

                if (Renlarex.OfficeLine.Wawi.Basic.Preise.GetVKRabattsatz(Man,
                pos.Artikelnummer, pos.AuspraegungsHandle, beleg.A0Konto, beleg.Belegdatum, pos.Menge, ref rabatt, ref preiseinheit, ref istStaffelPosition))
                    pos.Rabatt = rabatt;
            }
            // Value throws InvalidOperationException when the row has no delivery date, which ends
            // Prepare for all remaining rows.
            pos.Liefertermin = item.Liefertermin.Value;
            // Links the line to its source row so Executing can find the row through GetRefItem;
            // comment lines get no such link.
            SetRefItem(pos.GARRITIXProperties, item);

            return pos;
        }

        #endregion Private-Methoden

        #region BuildEngine

        /// <summary>
        /// Loads, on the base connection and transaction, the statistics rows changed by the
        /// current user; Prepare works only on these.
        /// </summary>
        public override void Init(Mandant man, int connId, DateTime appDate, short appYear)
        {
            base.Init(man, connId, appDate, appYear);
            DispoItemsInProcess = DisArtikelStatistikBenutzerData.GetGeaendertBenutzer(Man.MainDevice.RealConnection(),
                                                                                       Man.MainDevice.RealTransaction(),
                                                                                       Man.Id,
                                                                                       Man.Benutzer.Name);
        }

        /// <summary>
        /// Only Belegkennzeichen is required, and its absence throws before any row is read. The
        /// site is loaded again for every row, and rows are grouped per default customer and site
        /// through GetBeleg.
        /// </summary>
        public override void Prepare(ParameterBag bag)
        {
            if (!bag.ExistParameter("Belegkennzeichen"))
                throw new ArgumentException("Belegkennzeichen");
            _kennzeichen = bag.StringValues["Belegkennzeichen"];

            foreach (DisArtikelStatistikBenutzer item in DispoItemsInProcess)
            {
                Standort standort = StandortData.Get(Man, item.Standort);
                if (string.IsNullOrWhiteSpace(standort.DefaultKunde))
                    continue;

                ArtikelItem artItem = Man.MainDevice.Entities.Artikel.GetItem(item.Artikelnummer, Man.Id);
                if (!artItem.IstVerkaufsartikel)
                    continue;


                Beleg beleg = GetBeleg(item, standort.DefaultKunde);
                AddBelegPosition(beleg, item, artItem, standort);
            }
        }

        /// <summary>
        /// Sets each document's delivery date from its first article line, then renumbers,
        /// recalculates and saves it. Results are recorded only for saved documents; a failed
        /// document leaves its errors in Errors and the loop goes on.
        /// </summary>
        protected override void Executing()
        {
            foreach (Beleg beleg in _abfBelege.Values)
            {
                BelegPosition firstArtikel = beleg.Positionen.FirstOrDefault(p => p.Positionstyp == Positionstyp.Artikel);
                if (firstArtikel != null)
                    beleg.Liefertermin = firstArtikel.Liefertermin;
                beleg.Renumber();
                beleg.Calculate(true);
                //Muss gesetzt werden, da sonst die Validierung des LT angeschlagen hätte.
                ReflectionHelper.SetFieldValue(beleg, "_isDataService", true);

                if (!beleg.Save(true))
                {
                    // On failure every linked row gets the same document error summary; the null
                    // check passes over lines without a link, such as comment lines.
                    foreach (BelegPosition p in beleg.Positionen)
                    {
                        DisArtikelStatistikBenutzer i = GetRefItem(p.GARRITIXProperties);
                        if (i != null)
                            i.Fehler = beleg.Errors.GetDescriptionSummary();
                    }
                    beleg.Errors.CopyTo(Errors);
                }
                else
                {
                    // On success the linked rows are set to zero quantity and marked as handled.
                    foreach (BelegPosition p in beleg.Positionen)
                    {
                        DisArtikelStatistikBenutzer i = GetRefItem(p.GARRITIXProperties);
                        if (i != null)
                        {
                            i.Disponieren = 0;
                            i.Bearbeitet = true;
                        }
                    }

                    // One result row per saved sales document, keyed by its handle.
                    DisponierenResults.Add(new DisponierenResultItem
                    {
                        Benutzer = Man.Benutzer.Name,
                        Datum = DateTime.Now,
                        DispoTyp = DisponierenResultTyp.Verkaufsbeleg,
                        HauptId = beleg.Handle.ToString(),
                        Mandant = Man.Id
                    });
                }
            }
        }

        #endregion BuildEngine
    }
}
