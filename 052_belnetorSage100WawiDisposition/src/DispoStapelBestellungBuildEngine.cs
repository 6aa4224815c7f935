/*
 * Turns a stored disposition batch into purchase orders. Prepare reads the document settings from
 * a parameter bag, loads the batch and its site, and builds one purchase document per supplier and
 * site in memory, splitting each batch line across matching framework-contract positions. Execute
 * then opens a transaction and lets Executing save each document, write back the used-up batch
 * lines of the documents that saved and collect one result row per saved document; the rows are
 * inserted and the transaction committed. Prepare must run before Execute, because the documents,
 * the batch, the date settings and the session id are all filled there.
 */
using belnetor.Disposition;
using belnetor.Disposition.Dispostapel;
using DispostapelItem = belnetor.Disposition.Dispostapel.DispostapelItem;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Rahmenvertrag;
using belnetor.Sage100.Integration.Standort.Data;
using belnetor.Sage100.Wawi.Disposition.Helpers;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Devices;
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
    public class DispoStapelBestellungBuildEngine
    {
        public DispoStapelBestellungBuildEngine(Mandant mandant)
        {
            _mandant = mandant;
            _abfBelege = new Dictionary<string, Beleg>();
            _resultItems = new List<DisponierenResultItem>();
            _errors = new ApplicationStateInfo();

            // The session id stays zero until Prepare reads it from the bag; the result rows take
            // it from here.
            _sessionId = 0;
        }

        #region Properties

        /// <summary>
        /// Keyed by supplier account and site code joined with "::", so each key maps to exactly
        /// one purchase document.
        /// </summary>
        public Dictionary<string, Beleg> AbfBelege { get { return _abfBelege; } }
        public List<DisponierenResultItem> ResultItems { get { return _resultItems; } }
        public ApplicationStateInfo Errors { get { return _errors; } }

        #endregion Properties

        #region Private-Methoden

        /// <summary>
        /// Returns the cached document for this supplier and site, or creates and caches a new one.
        /// A new document gets the document code, date and year from Prepare, the user as editor,
        /// and the supplier account; an unknown account throws with the document's error summary.
        /// It then gets the account's matchcode, the currency rate for its period and the SEPA
        /// mandate, and, when the site has a positive goods-recipient address, that address as
        /// delivery address.
        /// </summary>
        private Beleg GetBeleg(DispostapelItem dispostapel, DispostapelPositionItem dispopos, Standort standort)
        {
            if (_abfBelege.ContainsKey(dispopos.Lieferant + "::" + standort.Kennzeichen))
                return _abfBelege[dispopos.Lieferant + "::" + standort.Kennzeichen];

            Beleg beleg = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(_mandant, Erfassungsart.Einkauf);
            beleg.Initialize(_kennzeichen, _belegdatum, _belegjahr);
            beleg.Bearbeiter = _mandant.Benutzer.Name;
            if (!beleg.SetKonto(dispopos.Lieferant, false))
                throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());
            beleg.A0Matchcode = _mandant.MainDevice.Entities.Kontokorrent.GetItem(beleg.A0Konto, _mandant.Id).Matchcode;
            beleg.Fremdwaehrungskurs = _mandant.WaehrungsManager.GetWaehrung(beleg.Wkz).GetRate(_mandant.Id, beleg.Periode, WaehrungskursTyp.Verkauf);
            beleg.RefreshSepaMandat(true, false);
            if (standort.AdresseWarenempfaenger.GetValueOrDefault() > 0)
            {
                beleg.A1AdressNummer = standort.AdresseWarenempfaenger.GetValueOrDefault();
                beleg.SetLieferadresse(standort.AdresseWarenempfaenger.GetValueOrDefault());
            }
            beleg.Bag.ShortValues["belnetorSilentMode"] = -1;
            beleg.Bag.ShortValues["belnetorAutoverarbeiten"] = -1;
            // The batch's site is copied into the document's USER_Standort field, so the saved
            // order carries the same site as the batch.
            beleg.UserProperties["USER_Standort"].Value = dispostapel.USER_Standort;
            _abfBelege.Add(dispopos.Lieferant + "::" + standort.Kennzeichen, beleg);
            return beleg;
        }

        /// <summary>
        /// Splits the batch line's base quantity over the framework-contract positions found for
        /// supplier, article, variant and document date, and books any rest as an ordinary line.
        /// Each contract position used adds a comment line with the contract text before its
        /// article line. Example: 100 units against contracts with 60 and 50 left, neither
        /// overbookable: the first takes 60 (40 left), the second takes 40 because 40 ≤ 50, and the
        /// loop stops at zero; with only the 60 contract, a free line of 40 follows.
        /// </summary>
        private void AddBelegPosition(Beleg beleg, DispostapelItem dispostapel, DispostapelPositionItem dispopos, Standort standort)
        {
            List<RahmenPosRefItem> rahmenPositionen = RahmenvertragManager.GetRahmenReferences(_mandant,
                                                                beleg.Erfassungsart,
                                                                beleg.A0Konto,
                                                                dispopos.Artikelnummer,
                                                                dispopos.AuspraegungId,
                                                                beleg.Belegdatum,
                                                                dispopos.MengeBasis);
            decimal verbleibendeMenge = dispopos.MengeBasis;
            foreach (RahmenPosRefItem rr in rahmenPositionen.Where(rr => rr.MengeBasis > 0))
            {
                BelegPosition posRahmen = new BelegPosition(beleg);
                posRahmen.Positionstyp = Positionstyp.Kommentar;
                posRahmen.Langtext = RahmenvertragData.SynchRahmenVertragText(rr.Rahmenvertrag.Rahmenvertragstext, null, rr.Rahmenvertrag);
                posRahmen.LangtextHtml = BelegFunctions.AddHtmlTagToString(posRahmen.Langtext);
                posRahmen.LangtextRtf = ConversionHelper.HtmlToRtf(posRahmen.LangtextHtml);
                beleg.Positionen.Add(posRahmen);

                // An overbookable contract (Ueberbuchbar -1), or one with enough left, takes the
                // whole remainder; otherwise the line takes only what the contract has left.
                decimal menge = verbleibendeMenge <= rr.MengeBasis || rr.Rahmenvertrag.Ueberbuchbar.GetValueOrDefault() == -1 ? verbleibendeMenge : rr.MengeBasis;
                BelegPosition pos = GetBelegPosition(beleg, dispostapel, dispopos, menge, standort);
                beleg.Positionen.Add(pos);
                // Contract handles, price, discount and texts are set after GetBelegPosition
                // returns, so they overwrite whatever price and discount it applied.
                pos.RahmenvertragsHandle = rr.RahmenId;
                pos.RahmenvertragPositionsHandle = rr.RahmenPosId;
                pos.Einzelpreis = rr.Rahmenvertrag.Rahmenpreis.GetValueOrDefault();
                pos.IstEinzelpreisManuell = true;
                // The contract's discount is used only when its USER_Rabatt field exists and is
                // positive; otherwise the line keeps its current discount.
                if (rr.Rahmenvertrag.UserDefinedFields.Contains("USER_Rabatt"))
                {
                    decimal rabatt = ConversionHelper.ToDecimal(rr.Rahmenvertrag.UserDefinedFields["USER_Rabatt"].Value);
                    if (rabatt > 0)
                        pos.Rabatt = rabatt;
                }

                pos.Dimensionstext = rr.Rahmenvertrag.Dimensionstext;
                pos.DimensionstextHtml = rr.Rahmenvertrag.DimensionstextHTML;
                pos.DimensionstextRtf = rr.Rahmenvertrag.DimensionstextRTF;
                pos.Langtext = rr.Rahmenvertrag.Langtext;
                pos.LangtextHtml = rr.Rahmenvertrag.LangtextHTML;
                pos.LangtextRtf = rr.Rahmenvertrag.LangtextRTF;
                BelegPositionExt.UpdateVorgangsReferenzen(pos);
                pos.Calculate();

                // Only this local remainder drives the loop; RefreshDispostapel zeroes the batch
                // line itself, so after the first contract line the batch line already reads zero
                // while the loop goes on.
                verbleibendeMenge -= menge;

                RefreshDispostapel(dispopos);

                if (verbleibendeMenge <= 0)
                {
                    break;
                }
            }

            // Whatever no contract covered, or the whole quantity when no contract matches,
            // becomes a line without contract reference.
            if (verbleibendeMenge > 0)
            {
                BelegPosition pos = GetBelegPosition(beleg, dispostapel, dispopos, verbleibendeMenge, standort);
                beleg.Positionen.Add(pos);
                pos.Calculate();

                RefreshDispostapel(dispopos);
            }
        }

        /// <summary>
        /// Builds one article line for the given base quantity. It sets article and variant,
        /// derives the entry quantity from the base quantity, and picks the site's storage location
        /// for that article if one exists. It copies the batch line's delivery date.
        /// </summary>
        private BelegPosition GetBelegPosition(Beleg beleg, DispostapelItem dispostapel, DispostapelPositionItem dispopos, decimal mengeBasis, Standort standort)
        {
            BelegPosition pos = new BelegPosition(beleg);
            pos.Initialize(Positionstyp.Artikel);
            pos.SetArtikel(dispopos.Artikelnummer, dispopos.AuspraegungId);
            pos.MengeBasis = mengeBasis;
            pos.RefreshMenge(true, 0);
            // A storage location is set only when the site lists this article and variant with a
            // positive location id; the lookup below takes the first such entry.
            if (standort.Artikel.Exists(a => a.Artikelnummer == dispopos.Artikelnummer && a.AuspraegungID == dispopos.AuspraegungId && a.PlatzID > 0))
            {
                StandortArtikel standortArt = standort.Artikel.FirstOrDefault(a => a.Artikelnummer == dispopos.Artikelnummer && a.AuspraegungID == dispopos.AuspraegungId && a.PlatzID > 0);
                string lagerplatzKbz = LagerData.LagerplatzToKurzbezeichnung(_mandant, standortArt.PlatzID.GetValueOrDefault());
                pos.SetLagerplatz(standortArt.PlatzID.GetValueOrDefault(), lagerplatzKbz);
            }

            // Without a contract handle, price and discount come from the batch line and the price
            // is flagged manual, as AddBelegPosition does for contract prices.
            if (pos.RahmenvertragsHandle <= 0)
            {
                decimal einzelpreis = dispopos.Einzelpreis;
                decimal rabatt = dispopos.Rabatt;
                int preiseinheit = dispopos.Preiseinheit;
                decimal menge = dispopos.MengeBasis / dispopos.MengeEKUmrechnung;
                pos.Einzelpreis = einzelpreis;
                pos.IstEinzelpreisManuell = true;
                pos.Rabatt = rabatt;
            }

            pos.Liefertermin = dispopos.Liefertermin;

            return pos;
        }

        #endregion Private-Methoden

        #region DataMembers
        private Mandant _mandant;
        private DispostapelItem _dispostapel;
        private string _kennzeichen;
        private string _stapelkennung;
        public DateTime _belegdatum;
        public Int16 _belegjahr;
        private int _sessionId;

        public List<DisponierenResultItem> _resultItems = new List<DisponierenResultItem>();
        private Dictionary<string, Beleg> _abfBelege;

        private ApplicationStateInfo _errors;

        #endregion DataMembers

        #region BuildEngine

        /// <summary>
        /// Reads the required parameters Belegkennzeichen, Stapelkennung, Belegdatum and Belegjahr,
        /// throwing an ArgumentException named after the first one missing, then loads the batch
        /// and the single site it names and builds the documents. Since every line shares that
        /// site, documents are in effect grouped by supplier. SessionId is checked only after the
        /// documents are built, so a missing SessionId throws with the documents already in
        /// AbfBelege.
        /// </summary>
        public void Prepare(ParameterBag bag)
        {
            if (!bag.ExistParameter("Belegkennzeichen"))
                throw new ArgumentException("Belegkennzeichen");
            _kennzeichen = bag.StringValues["Belegkennzeichen"];
            if (!bag.ExistParameter("Stapelkennung"))
                throw new ArgumentException("Stapelkennung");
            _stapelkennung = bag.StringValues["Stapelkennung"];

            if (!bag.ExistParameter("Belegdatum"))
                throw new ArgumentException("Belegdatum");
            _belegdatum = ConversionHelper.ToDateTime(bag.StringValues["Belegdatum"]);

            if (!bag.ExistParameter("Belegjahr"))
                throw new ArgumentException("Belegjahr");
            _belegjahr = ConversionHelper.ToInt16(bag.IntegerValues["Belegjahr"]);


            _dispostapel = DispostapelHelper.LoadDispostapel(_mandant, _stapelkennung);
            Standort standort = StandortData.Get(_mandant, _dispostapel.USER_Standort);

            foreach (DispostapelPositionItem dispopos in _dispostapel.Positionen)
            {
                Beleg beleg = GetBeleg(_dispostapel, dispopos, standort);
                AddBelegPosition(beleg, _dispostapel, dispopos, standort);
            }

            if (!bag.ExistParameter("SessionId"))
                throw new ArgumentException("SessionId");
            _sessionId = ConversionHelper.ToInt32(bag.IntegerValues["SessionId"]);
        }

        /// <summary>
        /// Runs Executing and the insert of the result rows in one transaction. Any exception is
        /// appended to Errors under a fixed code instead of being rethrown. The finally block rolls
        /// back whenever the commit was not reached. A document whose Save returns false does not
        /// throw; it only adds errors, and the other documents still commit.
        /// </summary>
        public virtual void Execute()
        {
            bool _tranActive = true;

            try
            {
                _mandant.MainDevice.GenericConnection.BeginTransaction();
                _tranActive = true;
                Executing();

                DisponierenResultData.Insert(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, _resultItems, _sessionId);

                _mandant.MainDevice.GenericConnection.CommitTransaction();
                _tranActive = false;
            }
            catch (Exception ex)
            {
                Errors.AppendError(25020, ex.Message);
            }
            finally
            {
                if (_tranActive)
                    _mandant.MainDevice.GenericConnection.RollbackTransaction();
            }
        }

        /// <summary>
        /// Saves each cached document in turn. The first article line's delivery date becomes the
        /// document's, and the document and its article lines get their DIN 1355 calendar week.
        /// Lines are then renumbered and totals recalculated before saving. A failed save copies
        /// the document's errors and moves on to the next document.
        /// </summary>
        public void Executing()
        {
            foreach (Beleg beleg in _abfBelege.Values)
            {
                BelegPosition firstArtikel = beleg.Positionen.FirstOrDefault(p => p.Positionstyp == Positionstyp.Artikel);
                if (firstArtikel != null)
                    beleg.Liefertermin = firstArtikel.Liefertermin;
                // Without an article line, the document keeps its own delivery date and its week
                // is taken from that.
                beleg.Lieferwoche = CalendarWeekDIN1355.FromDate(beleg.Liefertermin).ToInt32;

                foreach (BelegPosition p in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                {
                    p.Lieferwoche = CalendarWeekDIN1355.FromDate(p.Liefertermin).ToInt32;
                    p.LieferwocheLoad = CalendarWeekDIN1355.FromDate(p.Liefertermin).ToInt32;
                }

                beleg.Renumber();
                beleg.Calculate(true);
                //Muss gesetzt werden, da sonst die Validierung des LT angeschlagen hätte.
                ReflectionHelper.SetFieldValue(beleg, "_isDataService", true);

                if (!beleg.Save(true))
                {
                    beleg.Errors.CopyTo(_errors);
                }
                else
                {
                    // Only the lines of this document's supplier are written back (used up); the lines of
                    // a document that did not save, or is still to come, keep their quantities.
                    DispostapelHelper.SaveDispostapel(_mandant, new DispostapelItem
                    {
                        Mandant = _dispostapel.Mandant,
                        Stapelkennung = _dispostapel.Stapelkennung,
                        Stapeltyp = _dispostapel.Stapeltyp,
                        USER_Standort = _dispostapel.USER_Standort,
                        Positionen = _dispostapel.Positionen.FindAll(p => p.Lieferant == beleg.A0Konto)
                    });

                    // One result row per saved document, keyed by the document handle and this
                    // run's session id; Execute inserts these rows before commit.
                    _resultItems.Add(new DisponierenResultItem
                    {
                        Benutzer = _mandant.Benutzer.Name,
                        Datum = DateTime.Now,
                        DispoTyp = DisponierenResultTyp.Bestellung,
                        HauptId = beleg.Handle.ToString(),
                        Mandant = _mandant.Id,
                        SessionId = _sessionId,
                    });
                }
            }
        }

        #endregion BuildEngine

        #region Helper

        /// <summary>
        /// Marks a batch line as consumed by zeroing both its base and entry quantity.
        /// AddBelegPosition calls this once the line is on a document, and Executing later saves
        /// the zeroed lines of each supplier whose document saved.
        /// </summary>
        private void RefreshDispostapel(DispostapelPositionItem dispopos)
        {
            dispopos.MengeBasis = 0;
            dispopos.Menge = 0;
        }

        #endregion Helper
    }
}
