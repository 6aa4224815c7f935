/*
 * Turns the difference between what each pallet position holds and what the scanned document
 * recorded for it into production feedback on the document's production order. Process collects
 * the feedback entries and the last purchase prices of affected variants in memory. Executing then
 * saves the entries, links them to pallets, converts scrap entries and writes the prices back.
 * Process must run first, because it sets the client and engine that Executing reads. Both phases
 * share the feedback list, the price map and one order manager, which reactivates the order before
 * saving and ends that reactivation at the end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    public class PpsKorrektur : IPreBuilder, IPreBuilderExecutable
    {
        #region fields

        /// <summary>
        /// Feedback built during Process and saved together in Executing; each signed part of a
        /// pallet difference that is not skipped adds one entry.
        /// </summary>
        private readonly List<Rueckmeldung> _rueckmeldungen = new();
        /// <summary>
        /// Last purchase price per "Artikelnummer:AuspraegungsHandle", captured before saving so
        /// Executing can restore it; the first capture per key wins.
        /// </summary>
        private readonly Dictionary<string, decimal> _artikelpreise = new();
        private readonly FaBelegManager _faBelegeManager = new();

        /// <summary>
        /// Set in Process; Executing reads the document and the pallet manager through this field
        /// and the client below, so both are null until Process has run.
        /// </summary>
        private IMdeBuildEnginePaletten _mdeBuilderPal;
        private Mandant _man;

        #endregion

        public void Process(MdeBuildBase mdeBuilder)
        {
            // Only pallet build engines carry the pallet manager this step reads; any other
            // builder is rejected.
            if (mdeBuilder is not IMdeBuildEnginePaletten engine)
                throw new ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented, nameof(IMdeBuildEnginePaletten)));

            _man = mdeBuilder.Mandant;
            _mdeBuilderPal = engine;

            var pm = _mdeBuilderPal.PalettenManager;
            // Without a pallet manager, or without a production order on the document (null or 0),
            // nothing is collected and Executing works on an empty list.
            if (pm == null)
                return;

            if (mdeBuilder.VorbereiteterBeleg.FaBelID.GetValueOrDefault() == 0)
                return;

            var faBeleg = _faBelegeManager.GetFaBeleg(_man, _mdeBuilderPal.VorbereiteterBeleg.FaBelID.GetValueOrDefault());

            // Every reference of every position, nested positions included through the flattening,
            // is matched pallet by pallet.
            foreach (var posReference in mdeBuilder.VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen))
                foreach (var pal in posReference.Paletten)
                {
                    var palPos = pm.GetPalettePosStamm(pal.Versandeinheit, pal.Belegjahr, pal.StID);

                    // The pallet position's quantity minus what this reference recorded at the
                    // pallet's storage location: 100 held and 80 recorded leaves 20, while 100
                    // held and 120 recorded leaves -20.
                    var menge = palPos.ToMengePosition();
                    menge.Substract(posReference.ToMengePositionItem(((PaletteItem)palPos.ParentPalette).LagerplatzID.GetValueOrDefault()), true);

                    // The difference is split by sign, and each part goes through PrepareRm on its
                    // own; a zero part is skipped there unless the document type allows zero
                    // quantities.
                    var tuple = menge.SplitBySign();

                    PrepareRm(faBeleg, posReference.Parent.ArtikelItem, posReference.Parent.ArtikelVariantenItem, pal.PalettePosition(), tuple.Item1, posReference, mdeBuilder.IsNullMengeAllowed);
                    PrepareRm(faBeleg, posReference.Parent.ArtikelItem, posReference.Parent.ArtikelVariantenItem, pal.PalettePosition(), tuple.Item2, posReference, mdeBuilder.IsNullMengeAllowed);
                }
        }

        /// <summary>
        /// Builds one feedback entry from a signed quantity, binds it to the pallet position, the
        /// MDE reference and its capture date, and queues it for Executing.
        /// </summary>
        private void PrepareRm(Beleg faBeleg, ArtikelItem art, ArtikelVariantItem artVariant, PalettePosItem palPos, MengePositionItem menge, MdeBelegPositionReferenz posRef, bool isNullMengeAllowed)
        {
            if (menge.MengeBasis == decimal.Zero && !isNullMengeAllowed)
                return;

            // A negative difference is booked as scrap (Verschnitt); zero and positive differences
            // are booked as material.
            var rmType = menge.MengeBasis < decimal.Zero ? RueckmeldungTypType.Verschnitt : RueckmeldungTypType.Material;

            // The scrap quantity is passed on after Revert, and the same reverted quantity is also
            // set on the pallet position below.
            if (menge.MengeBasis < decimal.Zero)
                menge = menge.Revert();

            var rm = RueckmeldungProvider.CreateRueckmeldung(_man, faBeleg, (short)rmType, art, artVariant, menge, isNullMengeAllowed);

            // A null result from the provider drops this part without an entry.
            if (rm == null)
                return;

            rm.Mitarbeiternummer = PpsFunctions.Mitarbeiternummer(_man, _mdeBuilderPal.VorbereiteterBeleg.MdeErfasser);

            palPos.SetMenge(menge);
            // Both storage-location arguments take the quantity's own location.
            _mdeBuilderPal.PalettenManager.AddPalPosReference2PpsRm(palPos.ToPalPosReference(), rm, menge.LagerPlatzId, menge.LagerPlatzId, false);

            // The value -1 marks entries made here; after saving, Executing inserts pallet PPS
            // data only for entries that still carry -1.
            rm.GarritixProperties.ShortValues["belnetorRENROZOIgnoreGARRITIX"] = -1;

            BuildPpsData.SetMdePosReferenceToRm(posRef, rm);
            BuildPpsData.SetAbweichendesErfassungsdatum(posRef.Parent, rm);

            // For scrap, the variant's current last purchase price is remembered once per article
            // and variant; a variant missing from the article's list leaves no entry.
            if (rmType == RueckmeldungTypType.Verschnitt)
            {
                var pkId = $"{rm.Artikelnummer}:{rm.AuspraegungsHandle}";
                var artItem = RueckmeldungExt.ArtikelItem(rm, _man);
                var artVariantItem = artItem.Varianten.Find(a => a.AuspraegungID == rm.AuspraegungsHandle);
                if (artVariantItem != null && !_artikelpreise.ContainsKey(pkId))
                    _artikelpreise.Add(pkId, artVariantItem.LetzterEK.GetValueOrDefault());
            }

            _rueckmeldungen.Add(rm);
        }

        public void Executed()
        {
        }

        public void Executing()
        {
            _faBelegeManager.ReactivateIfRequired(_man, _mdeBuilderPal.VorbereiteterBeleg.FaBelID.GetValueOrDefault());

            RueckmeldungProvider.SaveRueckmeldungen(_man, _rueckmeldungen);

            // Any entry with errors aborts with code 25020 and the semicolon-joined error
            // summaries of every failing entry; none of the later steps run.
            if (_rueckmeldungen.Exists(b => b.Errors.Any()))
                throw new OfficeLineException(25020, string.Join(";", _rueckmeldungen.Where(b => b.Errors.Any()).Select(b => b.Errors.GetDescriptionSummary())));

            foreach (var rm in _rueckmeldungen.Where(r => r.GarritixProperties.ExistParameter("belnetorRENROZOIgnoreGARRITIX")))
            {
                if (rm.GarritixProperties.ShortValues["belnetorRENROZOIgnoreGARRITIX"] == -1)
                    PalettenDataPps.Insert(_man, rm);
            }

            RefreshRueckmeldungenVerschnitt();

            ResetArtikelpreisLetzterEk();

            _faBelegeManager.BeendenReactivated(_man);
        }

        public void Prepared()
        {
        }


        private void RefreshRueckmeldungenVerschnitt()
        {
            // Only scrap entries with a positive quantity are switched to negative material on the
            // order position of the same article and variant; a missing position handle is passed
            // as 0.
            foreach (var rm in _rueckmeldungen.Where(b => b.RueckmeldungTyp == (short)RueckmeldungTypType.Verschnitt))
            {
                if (rm.Menge <= 0)
                    continue;
                var posId = PpsDataFunctions.GetBelegPositionsHandle(_man, rm.BelegHandle, rm.Artikelnummer, rm.AuspraegungsHandle, (short)RueckmeldungTypType.Material);
                PpsRueckmeldungenHelper.SwitchRueckmeldungVerschnittToMaterialNegative(_man, rm, posId.GetValueOrDefault());
            }
        }

        /// <summary>
        /// For each remembered variant, writes the captured price back, deletes average-price
        /// history from the document date onward and recalculates the average from that date.
        /// </summary>
        private void ResetArtikelpreisLetzterEk()
        {
            // A missing document date becomes DateTime.MinValue, so the delete below then matches
            // every history row.
            var belegdatum = _mdeBuilderPal.VorbereiteterBeleg.Belegdatum.GetValueOrDefault().Date;
            foreach (var pkId in _artikelpreise.Keys)
            {
                if (pkId.Length == 0)
                    continue;
                // The key "A100:7" gives article "A100" and variant 7.
                var artikelnummer = pkId.Split(':')[0];
                var auspraegungID = ConversionHelper.ToInt32(pkId.Split(':')[1]);
                var einzelpreis = _artikelpreise[pkId];
                var sqlUpdateElbeLorArtikelverariantenletzterEk =
                    "update ELBELORArtikelVarianten set LetzterEK = @einzelpreis where Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";
                _man.MainDevice.Execute(sqlUpdateElbeLorArtikelverariantenletzterEk, new
                {
                    Mandant = _man.Id,
                    auspraegungId = auspraegungID,
                    einzelpreis,
                    artikelnummer
                });
                
                var stornieren =
                    "delete from ELBELORArtikelbewertungMEKHistorie where Mandant = @Mandant  and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Datum >= @Datum";
                _man.MainDevice.Execute(stornieren, new
                {
                    Mandant = _man.Id,
                    auspraegungId = auspraegungID,
                    Datum = belegdatum,
                    artikelnummer
                });
                
                MittlererEKBerechnung.Calculate(_man, artikelnummer, auspraegungID, belegdatum, 0, 0, false, false);
            }
        }
    }
}
