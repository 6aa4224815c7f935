/*
 * Builds production orders from disposition items and saves them in two phases. Init loads the
 * current user's changed disposition items. Prepare reads required flags from a ParameterBag and
 * either creates orders for every production article or reworks one existing order, collecting the
 * orders in FaBelege. GetMengen splits each requested quantity into parts by lot size, or rounds
 * it up to the production pack, and each part becomes one order. Every order carries its
 * disposition item via SetRefItem, so Executing can skip failed items, record results and mark
 * items done after saving.
 */
using belnetor.Disposition;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Pps;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Disposition
{
    public class FaBuildEngine : BuildEngine
    {
        /// <summary>
        /// Filled by CreateFaBelege and PrepareFaBelege and processed in list order by Executing.
        /// Nothing in this class clears it, so repeated Prepare calls append to it.
        /// </summary>
        public List<Beleg> FaBelege { get; set; } = new List<Beleg>();

        public override void Init(Mandant man, int connId, DateTime appDate, short appYear)
        {
            base.Init(man, connId, appDate, appYear);
            // Loads the items changed by the current user name for this mandant. In create mode
            // Prepare later replaces this set with the production articles from DispoItems.
            DispoItemsInProcess = DisArtikelStatistikBenutzerData.GetGeaendertBenutzer(Man.MainDevice.RealConnection(), Man.MainDevice.RealTransaction(), Man.Id, Man.Benutzer.Name);           
        }

        public void CreateFaBelege(Mandant man, DisArtikelStatistikBenutzer item, string artikel, int auspraegungId, string standort, string variante, bool createSub, byte terminierungsart, DateTime termin, bool losgroesse, MengePositionItem menge, bool sofortEinlasten, bool kapazitaetsbelegung)
        {
            // Orders are gathered locally and appended to FaBelege only after the loop, so an
            // exception partway through adds none of them.
            var faBelege = new List<Beleg>();
            var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, true);
            var disArtItem = DisArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, auspraegungId);
            var mengenCalc = new MengenCalculator(artItem);
            // GetMengen may change menge in place through the minimum lot or pack rounding, so the
            // caller's MengePositionItem can differ afterwards.
            var mengein = GetMengen(disArtItem, artItem, menge, mengenCalc, losgroesse);
                        
            foreach (MengePositionItem m1 in mengein)
            {
                var fa = FertigungsAuftragProvider.Create(man, artikel, auspraegungId, variante, createSub);
                fa.Belegjahr = AppYear;
                fa.LossgroessenBeachten = losgroesse;
                fa.TerminierungsArt = terminierungsart;
                fa.KapazitaetsBelegungPruefen = kapazitaetsbelegung;

                // Terminierungsart 1 treats termin as the planned start. Any other value makes it
                // the planned end.
                if (terminierungsart == 1) fa.SollStarttermin = termin;
                else fa.SollEndtermin = termin;

                // Quantity parts are in base units, so Sollmenge is converted back to the
                // production unit, and Fertigungsmenge starts equal to it.
                fa.Sollmenge  = mengenCalc.GetMenge(m1.MengeBasis, ArtikelMengenart.Fertigung);
                fa.Fertigungsmenge = fa.Sollmenge;
                fa.UserDefinedFields["USER_StandOrt"].Value = standort;
                // Sub-orders get the location only where their own field is empty.
                if (createSub) SetStandortUnterFa(fa, standort);

                if (sofortEinlasten)
                {
                    if (fa.Bag == null) fa.Bag = new ParameterBag();
                    // Executing only checks this value for non-zero before calling Einlasten.
                    fa.Bag.ShortValues["SofortEinlasten"] = -1;
                }
                
                faBelege.Add(fa);
                // Links the order to its disposition item. Executing reads the link back with
                // GetRefItem to skip failed items and to update Disponieren and Bearbeitet.
                SetRefItem(fa.Bag, item);

            }

            FaBelege.AddRange(faBelege);
        }

        /// <summary>
        /// Reworks the existing order faBelID for one item. The loaded order takes the first
        /// quantity part, each further part becomes a new order, and all of them are added to
        /// FaBelege.
        /// </summary>
        public void PrepareFaBelege(Mandant man, DisArtikelStatistikBenutzer item, int faBelID, string variante, bool createSub, byte terminierungsart, DateTime termin, bool losgroesse, bool sofortEinlasten, bool kapazitaetsbelegung, DispoKonstanten.FertigungsauftragAendernModus faAendernModus)
        {            
            var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, item.Artikelnummer, true);
            var disArtItem = DisArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, item.Artikelnummer, item.AuspraegungID);
            var fa = FertigungsAuftragProvider.Get(man, faBelID);
            var menge = new MengePositionItem();

            // Summing adds the open quantity to the order's current production quantity in base
            // units: 40 open plus an order of 60 gives 100. Replacing uses the open quantity
            // alone. Any other mode leaves a fresh MengePositionItem with its default quantity.
            if (faAendernModus == DispoKonstanten.FertigungsauftragAendernModus.FertigungsauftragMengeSummieren) 
                menge = new MengePositionItem { MengeBasis = item.Disponieren.GetValueOrDefault() + new MengenCalculator(artItem).GetMengeBasis(fa.Fertigungsmenge, ArtikelMengenart.Fertigung) };

            if (faAendernModus == DispoKonstanten.FertigungsauftragAendernModus.FertigungsauftragMengeErsetzen) 
                menge = new MengePositionItem { MengeBasis = item.Disponieren.GetValueOrDefault() };

            var mengenCalc = new MengenCalculator(artItem);            
            var mengein = GetMengen(disArtItem, artItem, menge, mengenCalc, losgroesse);

            foreach (MengePositionItem m1 in mengein)
            {

                // Only parts after the first create new orders. The first part overwrites the
                // quantity, dates and flags of the loaded order.
                if (mengein.IndexOf(m1) > 0)
                {
                    fa = FertigungsAuftragProvider.Create(man, item.Artikelnummer, item.AuspraegungID, variante, createSub);
                    fa.Belegjahr = AppYear;
                    if (createSub) SetStandortUnterFa(fa, item.Standort);
                    
                }

                fa.Sollmenge = mengenCalc.GetMenge(m1.MengeBasis, ArtikelMengenart.Fertigung);
                fa.LossgroessenBeachten = losgroesse;
                fa.TerminierungsArt = terminierungsart;
                fa.KapazitaetsBelegungPruefen = kapazitaetsbelegung;

                if (terminierungsart == 1) fa.SollStarttermin = termin;
                else fa.SollEndtermin = termin;

                fa.Fertigungsmenge = fa.Sollmenge;
                fa.UserDefinedFields["USER_Standort"].Value = item.Standort;

                if (sofortEinlasten)
                {
                    if (fa.Bag == null) fa.Bag = new ParameterBag();
                    fa.Bag.ShortValues["SofortEinlasten"] = -1;
                }

                FaBelege.Add(fa);
                SetRefItem(fa.Bag, item);
            }            
        }

        /// <summary>
        /// Turns one requested base-unit quantity into quantity parts, one per order. With lot
        /// sizes off, the result has exactly one part, rounded up to the production pack when one
        /// is set.
        /// </summary>
        private List<MengePositionItem> GetMengen(DisArtikel disArtItem, ArtikelItem artItem, MengePositionItem menge, MengenCalculator mengenCalc, bool losgroesse)
        {
            var result = new List<MengePositionItem>();

            if (losgroesse)
            {
                // The minimum lot size stays in the production unit for the comparisons below. A
                // missing value counts as 0, which never raises a non-negative quantity.
                var minGrosse = artItem.MinimaleLosgroesse.GetValueOrDefault();
                // The maximum lot size is converted to base units so it can split the base-unit
                // quantity. A missing maximum is taken as 0 before the conversion.
                var losgroesseBasis = mengenCalc.GetMengeBasis(artItem.MaximaleLosgroesse.GetValueOrDefault(), 
                    ArtikelMengenart.Fertigung);

                if (disArtItem.Produktionsgebinde > 0)
                {
                    // When both a pack size and a maximum lot are set, the lot rules apply and the
                    // pack size is not used for rounding.
                    if (losgroesseBasis > 0)
                    {
                        // The comparison runs in the production unit. If the request is below the
                        // minimum, the base quantity is replaced by the minimum converted to base
                        // units.
                        if (minGrosse > mengenCalc.GetMenge(menge.MengeBasis, ArtikelMengenart.Fertigung))
                        {
                            // Sollmenge muss mindestens Mindest-Losgröße sein
                            menge.MengeBasis = mengenCalc.GetMengeBasis(minGrosse, ArtikelMengenart.Fertigung);
                        }

                        // If Split yields parts of 100, 100 and 50 and the minimum is 80 base
                        // units, the last part becomes 80 and the orders total 280.
                        result = menge.Split(losgroesseBasis);
                        var minGrosseBasis = mengenCalc.GetMengeBasis(minGrosse, ArtikelMengenart.Fertigung);
                        // The minimum lot size is converted to base units before comparing. A last
                        // partial lot below the minimum is raised to it, so the total can exceed the
                        // planned quantity.
                        result.ForEach(p => p.MengeBasis = (p.MengeBasis < minGrosseBasis) ? minGrosseBasis : p.MengeBasis);
                    }
                    else  // Auf Produktionsgebinde aufrunden
                    {
                        // auf Produktionsgebinde aufrunden
                        if (menge.MengeBasis % disArtItem.Produktionsgebinde != 0)
                        {
                            // Rounds up to the next whole multiple of the pack: 23 with a pack of
                            // 10 gives 10 × Ceiling(2.3) = 30. Exact multiples skip this. In this
                            // branch the minimum lot size is not applied.
                            menge.MengeBasis = disArtItem.Produktionsgebinde * Math.Ceiling(menge.MengeBasis / disArtItem.Produktionsgebinde);
                        }

                        result.Add(menge);                            
                    }
                }
                else
                {
                   
                    // Without a pack size the minimum is still enforced on the total, but the
                    // parts returned by Split are not raised to the minimum as they are in the
                    // branch above.
                    if (minGrosse > mengenCalc.GetMenge(menge.MengeBasis, ArtikelMengenart.Fertigung))
                    {
                        // Sollmenge muss mindestens Mindest-Losgröße sein
                        menge.MengeBasis = mengenCalc.GetMengeBasis(minGrosse, ArtikelMengenart.Fertigung);
                    }

                    result = menge.Split(losgroesseBasis);
                }
            }
            else
            {               
                if (disArtItem.Produktionsgebinde > 0)
                {
                    if (menge.MengeBasis % disArtItem.Produktionsgebinde != 0)
                    {
                        menge.MengeBasis = disArtItem.Produktionsgebinde * Math.Ceiling(menge.MengeBasis / disArtItem.Produktionsgebinde);
                    }

                    result.Add(menge);
                }

                if (disArtItem.Produktionsgebinde <= 0) result.Add(menge);                
            }

            return result;
        }

        public override void Prepare(ParameterBag bag)
        {            
            // All six flags must be present. Each missing one raises an ArgumentException named
            // after it before any value is read.
            if (!bag.ExistParameter("MitUnterbaugruppen")) throw new ArgumentException("MitUnterbaugruppen");
            if (!bag.ExistParameter("Terminierungsart")) throw new ArgumentException("Terminierungsart");
            if (!bag.ExistParameter("Losgroesse")) throw new ArgumentException("Losgroesse");
            if (!bag.ExistParameter("SofortEinlasten")) throw new ArgumentException("SofortEinlasten");
            if (!bag.ExistParameter("Kapazitaetsbelegung")) throw new ArgumentException("Kapazitaetsbelegung");
            if (!bag.ExistParameter("FertigungsauftragModus")) throw new ArgumentException("FertigungsauftragModus");

            var mitUnterbaugruppen = bag.ShortValues["MitUnterbaugruppen"].ToBoolean();
            var terminierungsart = bag.ShortValues["Terminierungsart"].ToByte();
            var losgroesse = bag.ShortValues["Losgroesse"].ToBoolean();
            var sofortEinlasten = bag.ShortValues["SofortEinlasten"].ToBoolean();
            var kapazitaetsbelegung = bag.ShortValues["Kapazitaetsbelegung"].ToBoolean();
            var Modus = (DispoKonstanten.FertigungsauftragModus)bag.ShortValues["FertigungsauftragModus"].ToInt16();

            if (Modus == DispoKonstanten.FertigungsauftragModus.FertigungsauftragErstellen)
            {

                // Only production articles are processed, and this filtered sequence replaces the
                // set that Init loaded into DispoItemsInProcess.
                DispoItemsInProcess = DispoItems.Where(d => d.IstFertigungsartikel);

                foreach (var item in DispoItemsInProcess)
                {
                    // The open disposition quantity is the base-unit request. A missing value
                    // counts as 0.
                    var menge = new MengePositionItem {MengeBasis = item.Disponieren.GetValueOrDefault()};
                    // Terminierungsart 1 takes the item's planned start and any other value its
                    // planned end. A missing date falls back to today.
                    var termin = terminierungsart == 1 ? item.SollStart : item.SollEnde;
                    if (termin == null) termin = DateTime.Today;
                    CreateFaBelege(Man, item, item.Artikelnummer, item.AuspraegungID, item.Standort, null, mitUnterbaugruppen, terminierungsart, termin.GetValueOrDefault(), losgroesse, menge, sofortEinlasten, kapazitaetsbelegung);
                }
            }                        
            else
            {                 
                // Change mode also needs the change mode and the order ID. They are checked only
                // here, so create mode works without them.
                if (!bag.ExistParameter("FertigungsauftragAendernModus")) throw new ArgumentException("FertigungsauftragAendernModus");
                if (!bag.ExistParameter("Fertigungsauftrag")) throw new ArgumentException("Fertigungsauftrag");

                var modus = (DispoKonstanten.FertigungsauftragAendernModus)bag.ShortValues["FertigungsauftragAendernModus"].ToInt16();
                // The order ID comes from the integer values, while all the flags come from the
                // short values.
                var faBelID = bag.IntegerValues["Fertigungsauftrag"].ToInt32();
                // Changing an order takes only the first production article. If there is none,
                // nothing is changed.
                var item = DispoItems.Where(d => d.IstFertigungsartikel).FirstOrDefault();
                if (item == null) return;
                var termin = terminierungsart == 1 ? item.SollStart : item.SollEnde;

                if (termin == null) termin = DateTime.Today;
                PrepareFaBelege(Man, item, faBelID, null, mitUnterbaugruppen, terminierungsart, termin.GetValueOrDefault(), losgroesse, sofortEinlasten, kapazitaetsbelegung, modus);                                
            }
        }

        /// <summary>
        /// Processes FaBelege in order. An item already marked with an error is skipped; otherwise
        /// the order is recalculated, scheduled, optionally loaded, then saved.
        /// </summary>
        protected override void Executing()
        {
            if (FaBelege == null) return;

            foreach (Beleg fa in FaBelege)
            {
                var item = GetRefItem(fa.Bag);
                // Once a failed save sets Fehler below, later orders whose GetRefItem yields the
                // same item are skipped here too, such as the remaining parts of a split quantity.
                if (!string.IsNullOrWhiteSpace(item.Fehler))
                {
                    continue;
                }

                fa.Recalc(true);
                fa.Terminieren();

                // Only orders whose bag holds a non-zero SofortEinlasten are loaded before saving.
                if (fa.Bag != null && fa.Bag.ExistParameter("SofortEinlasten") && fa.Bag.ShortValues["SofortEinlasten"] != 0)
                {
                    var erg = fa.Einlasten(true);
                }

                // A failed save stores the error summary on the item and copies the order's errors
                // into the engine's Errors. It then moves on without recording a result.
                if (!fa.Save(true))
                {
                    item.Fehler = fa.Errors.GetDescriptionSummary();
                    fa.Errors.CopyTo(Errors);
                    continue;
                }

                // Each saved order adds one result entry keyed by its document handle, with user,
                // mandant and the current time.
                DisponierenResults.Add(new DisponierenResultItem
                {
                    Benutzer = Man.Benutzer.Name,
                    Datum = DateTime.Now,
                    DispoTyp = DisponierenResultTyp.Fertigungsauftrag,
                    HauptId = fa.BelegHandle.ToString(),
                    Mandant = Man.Id
                });

                // Marks the item as handled. With split quantities this already happens after the
                // first part that saves.
                item.Disponieren = 0;
                item.Bearbeitet = true;
            }
        }

        /// <summary>
        /// Walks the sub-orders recursively and sets the location field to the given location only
        /// where it is empty.
        /// </summary>
        private void SetStandortUnterFa(Beleg fa, string standort)
        {
            foreach (Beleg belegPosition in fa.Belege)
            {
                // A null, empty or blank value counts as unset, so a location already filled in on
                // a sub-order is kept.
                if ( string.IsNullOrWhiteSpace(ConversionHelper.ToString(belegPosition.UserDefinedFields["USER_StandOrt"].Value)) )
                    belegPosition.UserDefinedFields["USER_StandOrt"].Value = standort;

                SetStandortUnterFa(belegPosition, standort);
            }
        }
    }
}
