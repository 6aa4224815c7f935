using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Data;
using System.Linq.Expressions;
using Renlarex.OfficeLine.Wawi.Tools.VDA.Elemente;
using System.Data;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Telrirel;

namespace belnetor.Sage100.Integration.Rahmenvertrag
{
    public class RahmenvertragManager
    {
        private const string RahmenvertragEKBelegKennzeichen = "ERV";
        private const string RahmenvertragVKBelegKennzeichen = "VRV";

        /// <summary>
        /// Throws only the first stored item error, although several groups may have failed; every
        /// item of a failed group carries the same message.
        /// </summary>
        public static List<Beleg> CreateRahmenvertraege(Mandant man, List<RahmenvertragItem> rahmenList)
        {
            List<Beleg> belege;

            if (!TryCreateRahmenvertraege(man, rahmenList, out belege))
            {
                //fail fast on first exception that is encountered
                var exceptionItem = rahmenList.FirstOrDefault(i => !string.IsNullOrEmpty(i.BelegCreationFailedFehler));
                // If creation failed without any item carrying a message, exceptionItem is null
                // here and this line throws a NullReferenceException instead.
                throw new OfficeLineException(exceptionItem.BelegCreationFailedFehler);
            }

            return belege;
        }

        /// <summary>
        /// Items with a null or non-positive Rahmenmenge are skipped, so an input with no
        /// quantities yields an empty list and true.
        /// </summary>
        public static bool TryCreateRahmenvertraege(Mandant man, List<RahmenvertragItem> rahmenList, out List<Beleg> belege)
        {
            belege = new List<Beleg>();
            var result = true;

            // One document per distinct Kto and Typ pair, e.g. three items for account 10000, two
            // "EK" and one "VK", give two documents.
            var groupedRahmenvertraege = rahmenList
                .Where(r => r.Rahmenmenge > 0)
                .GroupBy(r => new { r.Kto, r.Typ });

            foreach (var group in groupedRahmenvertraege)
            {
                // A failure in one group does not stop the others; the successful documents stay
                // in belege and the result turns false.
                try
                {
                    belege.Add(CreateRahmenvertrag(man, group.Key.Kto, group.Key.Typ, group.ToList()));
                }
                catch (Exception ex)
                {
                    // The error is written back onto the caller's items so that the caller can see
                    // which input rows failed.
                    foreach (var item in group)
                        item.BelegCreationFailedFehler = ex.Message;
                    result = false;
                }
            }

            return result;
        }

        /// <summary>
        /// Creates one Rahmenvertrag Beleg per Konto and Typ of the specified items, using the given BelegDatum/BelegJahr.
        /// </summary>    
        public static bool TryCreateRahmenvertraege(Mandant man, List<RahmenvertragItem> rahmenList, DateTime belegdatum, short belegjahr, out List<Beleg> belege)
        {
            belege = new List<Beleg>();
            var result = true;

            var groupedRahmenvertraege = rahmenList
                .Where(r => r.Rahmenmenge > 0)
                .GroupBy(r => new { r.Kto, r.Typ });

            foreach (var group in groupedRahmenvertraege)
            {
                try
                {
                    belege.Add(CreateRahmenvertrag(man, group.Key.Kto, group.Key.Typ, group.ToList(), belegdatum, belegjahr));
                }
                catch (Exception ex)
                {
                    foreach (var item in group)
                        item.BelegCreationFailedFehler = ex.Message;
                    result = false;
                }
            }

            return result;
        }

        /// <summary>
        /// Uses the application date and the client's fiscal year as document date and year.
        /// </summary>
        private static Beleg CreateRahmenvertrag(Mandant man, string kto, string typ, IEnumerable<RahmenvertragItem> rahmenList)
        {
            return CreateRahmenvertrag(man, kto, typ, rahmenList, DateFunctions.AppDate, DateFunctions.ManJahr);
        }

        private static Beleg CreateRahmenvertrag(Mandant man, string kto, string typ, IEnumerable<RahmenvertragItem> rahmenList, DateTime belegdatum, short belegjahr)
        {
            // Returns null for a null or empty list; the public callers only pass non-empty
            // groups.
            if (rahmenList == null) return null;
            if (!rahmenList.Any()) return null;

            // Any Typ other than "EK" (case-insensitive) produces a sales document.
            var beleg = new Beleg(man, typ.ToUpper() == "EK" ? Erfassungsart.RahmenauftragsbestaetigungEK : Erfassungsart.RahmenauftragsbestaetigungVK);
            beleg.Initialize(typ.ToUpper() == "EK" ? RahmenvertragEKBelegKennzeichen : RahmenvertragVKBelegKennzeichen, belegdatum, belegjahr);
            // SetKonto must run before the exchange rate and the standard texts are read, since
            // these depend on the account's currency, period and language.
            if (!beleg.SetKonto(kto, false))
                throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());
            beleg.Fremdwaehrungskurs = man.WaehrungsManager.GetWaehrung(beleg.Wkz).GetRate(man.Id, beleg.Periode, WaehrungskursTyp.Primaer);
            beleg.ReadObligatorischeZuschlaege();
            beleg.ReadObligatorischeStaffelrabatte();
            beleg.ReadStandardTexte(true);

            beleg.AutoReverseCharge = true;
            //füge den SEPA-Mandat-Datensatz ein
            beleg.RefreshSepaMandat(true, false);
            
            // Each item adds a text position followed by an article position, so the document
            // alternates text and article.
            foreach (var item in rahmenList)
            {
                //Belegkopf UserDefinedFields übernehmen
                foreach (var udf in item.UserDefinedFields)
                {
                    // Header fields are overwritten per item, so for fields set by several items
                    // the last item's value wins.
                    if (beleg.UserProperties.Contains(udf.Field))
                        beleg.UserProperties[udf.Field].Value = udf.Value;
                }

                var positionText = new BelegPosition(beleg);
                positionText.Initialize(Positionstyp.Text);

                // The standard text is also written back onto the item so that it is stored with
                // the tracking record.
                var standardText = RahmenvertragData.GetRavTextStandard(man, beleg.Sprache);
                item.Rahmenvertragstext = standardText.Text;
                item.RahmenvertragstextHTML = standardText.TextHTML;
                item.RahmenvertragstextRTF = standardText.TextRTF;

                positionText.Langtext = standardText.Text;
                positionText.LangtextHtml = standardText.TextHTML;
                positionText.LangtextRtf = standardText.TextRTF;
                beleg.Positionen.Add(positionText);

                var position = new BelegPosition(beleg);
                if (!position.SetArtikel(item.Artikelnummer, item.AuspraegungId))
                    throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());
                // Quantities are in the item's unit; RefreshBasismenge derives the base quantity
                // from it.
                position.Menge = item.Rahmenmenge ?? 0;
                position.RefreshBasismenge(true, 0);

                // A positive contract price is fixed as a manual price; otherwise the price found
                // by the document is taken and copied back, with its currency, onto the item.
                if (item.Rahmenpreis > 0)
                {
                    position.Einzelpreis = item.Rahmenpreis ?? 0;
                    position.IstEinzelpreisManuell = true;
                }
                else
                {
                    item.Rahmenpreis = position.Einzelpreis;
                    item.Wkz = beleg.Wkz;
                }

                //Positions-UserDefinedFields übernehmen
                foreach (var posUdf in item.UserDefinedFields)
                {
                    if (position.UserProperties.Contains(posUdf.Field))
                        position.UserProperties[posUdf.Field].Value = posUdf.Value;
                }
                
                beleg.Positionen.Add(position);
                
                // bind the position(s) to the Rahmenvertrag ERP daten
                RahmenvertragData.SetRahmenvertrag(position, item);
                RahmenvertragData.SetRahmenvertrag(positionText, item);
            }

            // Renumbering and calculating only after all positions exist, so totals, surcharges
            // and discounts cover every position.
            beleg.Renumber();
            beleg.Calculate(true);

            return beleg;
        }

        /// <summary>
        /// Returns the documents whose save failed; with continueOnFailure false the first failure
        /// throws and rolls everything back.
        /// </summary>
        public static List<Beleg> InsertBelege(Mandant man, List<Beleg> belege, bool continueOnFailure)
        {
            var dataTransactionStarted = false;
            List<Beleg> result = new List<Beleg>();

            try
            {
                man.MainDevice.GenericConnection.BeginTransaction();
                // The flag makes the finally block roll back only when the transaction was begun
                // and not yet committed.
                dataTransactionStarted = true;

                foreach (var beleg in belege)
                {
                    if (!beleg.Save(true))
                    {
                        result.Add(beleg);
                        if (!continueOnFailure)
                            throw new OfficeLineException(beleg.Errors.GetDescriptionSummary());
                    }
                    else
                    {
                        // Tracking records are written only after Save, because the document and
                        // position handles and the document number exist only then.
                        foreach (var position in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                        {
                            var rpi = RahmenvertragData.GetRahmenvertrag(position);
                            if (rpi == null)
                                continue;
                            rpi.BelID = position.BelegHandle;
                            rpi.BelPosID = position.Handle;
                            rpi.Typ = position.Erfassungsart == Erfassungsart.RahmenauftragsbestaetigungEK ? "EK" : "VK";
                            rpi.Aktiv = true;
                            rpi.Belegnummer = beleg.Belegnummer;
                            rpi.Mandant = man.Id;
                            if (position.Rabatt > 0 && rpi.UserDefinedFields.Contains("USER_Rabatt")) rpi.UserDefinedFields["USER_Rabatt"].Value = position.Rabatt;
                            RahmenvertragData.Insert(man, rpi);

                            // A position that was already bound keeps its handle; otherwise it
                            // points at the new tracking record.
                            if(position.RahmenvertragsHandle == 0) position.RahmenvertragsHandle = rpi.Id;
                        }

                        // Text positions only update the stored text of their record; no new
                        // record is inserted for them.
                        foreach (var position in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Text))
                        {
                            var rpi = RahmenvertragData.GetRahmenvertrag(position);
                            if (rpi == null)
                                continue;
                            RahmenvertragData.UpdateText(man, position);
                        }
                    }
                }

                man.MainDevice.GenericConnection.CommitTransaction();
                dataTransactionStarted = false;

                return result;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                if (dataTransactionStarted)
                    man.MainDevice.GenericConnection.RollbackTransaction();
            }
        }

        public static void InsertBelege(Mandant man, List<Beleg> belege)
        {
            InsertBelege(man, belege, false);
        }

        /// <summary>
        /// This method offers a possibility to retrieve available <see cref="RahmenvertragItem"/>s for an item, type and amount at a given date.
        /// The search is performed for exactly one article, since this is based on the DM_VDKUMSATROHERTRAG table that compiles the total amount of a article for a document 
        /// (see http://stackoverflow.com/questions/28608368/make-group-by-clause-yield-one-single-result-with-sql-server-cte-query)
        /// </summary>
        /// <param name="man">The current database context/mandant</param>
        /// <param name="erfassungsart">Specifies the type of the RV e.g. EK or VK</param>
        /// <param name="konto">Specifies the account for that the RV belongs to</param>
        /// <param name="artikelnummer">Specifies the article number that will be used to find an RV that adresses that specific article number</param>
        /// <param name="belegDatum">Specifies the date in accourance with the validity date range of the RV postions</param>
        /// <param name="mengeBasisRequired">Specifies the amount that shall be used for the search in accourance with the RV position remaining amount</param>
        /// <returns>See <see cref="RahmenPosRefItem"/></returns>
        public static List<RahmenPosRefItem> GetRahmenReferences(Mandant man, Erfassungsart erfassungsart, string konto, string artikelnummer, int auspraegungId, DateTime belegDatum, decimal mengeBasisRequired)
        {
            // Collects references until the requested base quantity is covered; if all contracts
            // together do not suffice, the partial list is returned.
            var items = new List<RahmenPosRefItem>();

            var rahmenVertraege = RahmenvertragData.GetAvailableRahmenvertraege(man, erfassungsart, konto, artikelnummer, auspraegungId, belegDatum);

            foreach (var rv in rahmenVertraege)
            {
                // check if the RV is still available (according to the amount)
                // the check is performed against the basis menge

                decimal rvAmountAvailable = (rv.Rahmenmengebasis ?? 0) - rv.PositionItems.SelectMany(p => p.VorgangPositions).Sum(v => v.GGBestellt ?? 0);

                // if there is no open order position where the article is referenced ...
                if (!rv.PositionItems.Where(p => p.IstErledigt == 0).Any())
                {
                    // check if the main rv position has a remaining open amount
                    if (rvAmountAvailable >= mengeBasisRequired)
                    {
                        // the main position itself is sufficient to provide the whole amount ...
                        items.Add(new RahmenPosRefItem() { RahmenId = rv.Id, MengeBasis = mengeBasisRequired, Rahmenvertrag = rv });
                        return items;
                    }
                    else if (rvAmountAvailable > 0)
                    {
                        // get the main rv's remainig amount (not used), update the required menge, and proceed with the next RV if required
                        items.Add(new RahmenPosRefItem() { RahmenId = rv.Id, MengeBasis = rvAmountAvailable, Rahmenvertrag = rv });
                        mengeBasisRequired -= rvAmountAvailable;
                    }
                }
                else
                {
                    // an open order for the rv exists - therefore use the rv open positions
                    foreach (var pos in rv.PositionItems)
                    {
                        // filter RV POS articles only and eliminate the reserved ones
                        if ((pos.Menge ?? 0) >= 0 && pos.VorgangPositions.Any())
                            continue;

                        // calculate the amount of open order positions for the current rv position
                        decimal rvAmount = (pos.Menge ?? 0) * rv.UmrechnungsfaktorVKEK * rv.UmrechnungsfaktorVPVKEK - pos.VorgangPositions.Sum(v => v.GGGeliefert ?? 0);

                        // check it the order pos amount of that rv pos is sufficient for the amount requested
                        if (rvAmount >= mengeBasisRequired)
                        {
                            // the current rv position itself is sufficient to provide the whole amount ...
                            items.Add(new RahmenPosRefItem() { RahmenId = rv.Id, RahmenPosId = pos.RavPosId, MengeBasis = mengeBasisRequired, Rahmenvertrag = rv, RahmenvertragPosition = pos });
                            return items;
                        }
                        else if (rvAmount > 0)
                        {
                            // get the current open rv position (not delivered), update the required menge, and proceed with the next RV if required
                            items.Add(new RahmenPosRefItem() { RahmenId = rv.Id, RahmenPosId = pos.RavPosId, MengeBasis = rvAmount, Rahmenvertrag = rv, RahmenvertragPosition = pos });
                            mengeBasisRequired -= rvAmount;
                        }
                    }
                }
            }

            return items;
        }
    }

    public class RahmenPosRefItem
    {
        /// <summary>
        /// RAHMENVERTRAG.ID of the main RV pos requested
        /// </summary>
        public int RahmenId { get; set; }

        /// <summary>
        /// RAHMENVERTRAGPOS.ID of the positions requested
        /// </summary>
        public int RahmenPosId { get; set; }

        /// <summary>
        /// The amount that can be provided by the RV (or rv pos) according to the requested amount
        /// </summary>
        public decimal MengeBasis { get; set; }

        /// <summary>
        /// The item reference in case entire information is required     
        /// </summary>
        public RahmenvertragItem Rahmenvertrag { get; set; }

        /// <summary>
        /// The item reference in case entire information is required     
        /// </summary>
        public RahmenvertragPositionItem RahmenvertragPosition { get; set; }
    }
}
