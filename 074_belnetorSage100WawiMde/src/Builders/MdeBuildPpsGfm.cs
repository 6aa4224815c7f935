/*
 * Turns an MDE document of type GF1 or GF2 into PPS total completion reports (GesamtFm) against
 * production orders. Initialize reads the report type and the options from the document type's
 * command string. Preparing groups the PPS reference positions, either one per reference or, in
 * merge mode, by order, article, variant and storage place, and builds a GesamtFm for each group
 * into GesamtFms. Executing runs these reports, saves collis and, unless the mode is None,
 * finishes the affected orders. Executed ends reactivated orders, records the report handles as
 * results and marks the references as processed. FaBelegManager carries the loaded and reactivated
 * orders from preparation through to Executed.
 */
using Renlarex.Core.Data;
using belnetor.Mde;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared.FromSage;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public class MdeBuildPpsGfm : MdeBuildBase, IMdeBuildEnginePps
    {
        #region private & protected members

        /// <summary>
        /// Holds the document mark; after Initialize it is only ever GF1 or GF2.
        /// </summary>
        protected string RmType;
        protected bool IstKorrekturBuchung;
        protected short CreateCharge;
        /// <summary>
        /// True only for GF2; it is passed to order loading, reactivation, finishing and GesamtFm,
        /// so subassemblies are reported as well.
        /// </summary>
        protected bool MitUnterbaugruppen;        
        /// <summary>
        /// Set from the MergeMode parameter; it switches Preparing to grouped references.
        /// </summary>
        bool _mergeMode;

        #endregion

        #region public & internal members

        public GesamtFmConfig GesamtFmConfig { get; private set; }
        /// <summary>
        /// Filled by Preparing and consumed in this order by Executing and Executed.
        /// </summary>
        public List<GesamtFm> GesamtFms { get; set; } = new List<GesamtFm>();
        /// <summary>
        /// One instance is shared by GetFaBeleg, Executing and Executed, so the orders it
        /// reactivated can be ended again in Executed.
        /// </summary>
        public FaBelegManager FaBelegManager { get; } = new FaBelegManager();
        public FaBeendenMode FaBeendenModus { get; set; }
        public bool ReactivateFaIfRequired { get; set; }
        public bool IstRuesten { get; private set; }
        public bool IstZusatzVerbrauch { get; private set; }

        #endregion

        #region override

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

            string[] rmTypes = { "GF2", "GF1" };

            RmType = mdeBeleg.Belegkennzeichen;
            // Any other mark aborts initialization, and the message lists the allowed values.
            if (!rmTypes.Contains(RmType))
            {
                throw new ArgumentOutOfRangeException("Rückmeldungstyp '" + RmType + "' nicht unterstützt. (Nur '" + string.Join(", ", rmTypes) + "' zulässig.)");
            }

            string cmd = this.MdeBelegart.Command;
            // The flag is inverted: reactivation stays on unless IgnoreReactivateFaIfRequired is
            // set.
            ReactivateFaIfRequired = !Expression.GetParameter(this.MdeBelegart.Command, "IgnoreReactivateFaIfRequired").ToBoolean();
            // The short value is cast to the enum; FaBeendenMode.None makes Executing skip
            // finishing orders.
            FaBeendenModus = (FaBeendenMode) Expression.GetParameter(this.MdeBelegart.Command, "FaBeendenModus").ToInt16();

            IstKorrekturBuchung = ConversionHelper.ToBoolean(Expression.GetParameter(cmd, "IstKorrekturBuchung"));
            CreateCharge = ConversionHelper.ToInt16(Expression.GetParameter(cmd, "CreateCharge"));
            MitUnterbaugruppen = mdeBeleg.Belegkennzeichen == "GF2";
            IstRuesten = Expression.GetParameter(cmd, "IstRuesten").ToBoolean();
            IstZusatzVerbrauch = Expression.GetParameter(cmd, "IstZusatzVerbrauch").ToBoolean();
            _mergeMode = Expression.GetParameter(cmd, "MergeMode").ToBoolean();
            // The report configuration depends on the document type and on the document date.
            GesamtFmConfig = MdeBelegartHelper.GetGesamtFmConfig(man, MdeBelegart, VorbereiteterBeleg.Belegdatum);
        }

        protected override bool SecurityValidation()
        {
            if (!base.SecurityValidation()) return false;
            // Besides the base checks, this requires a device license for the MDE production app
            // for this machine and user; false stops processing.
            if (!SecurityHelper.LicValidDevice(this.Mandant, this.Errors, "mobile Datenerfassung Produktion", SecurityParameter.SecurityApps.SecurityAppsMDEPPS, VorbereiteterBeleg.MachineID, MdeUser)) return false;
            return true;
        }

        #endregion

        #region private

        /// <summary>
        /// Loads the order, lets a subclass collect reports to delete, builds the GesamtFm and then
        /// links each reference to it.
        /// </summary>
        private void PrepareGesamtFm(int faBelId, IEnumerable<MdeBelegPositionReferenz> refs)
        {
            Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg faBeleg = GetFaBeleg(faBelId);
            if (faBeleg == null)
                throw new OfficeLineException(String.Format("Fertigungauftrag {0} kann nicht ermittelt werden.", faBelId));

            // This must run before InitGesamtFm, which copies the keys of rmsToDelete into
            // RueckmeldungIdsIgnore.
            PrepareRueckmeldungen2Delete(refs);

            var gesamtFm = InitGesamtFm(faBeleg, refs);
            if (gesamtFm != null) this.GesamtFms.Add(gesamtFm);

            //nullmenge datenset
            var nullMengen = IsNullMengeAllowed ? refs : refs.Where(b => b.MengeBasis != 0);

            // References with MengeBasis 0 get a GesamtRueckmeldung, pallets or packaging units
            // only when zero quantities are allowed.
            nullMengen
                .ForEach(r =>
                {
                    r.SetParameter("GesamtRueckmeldung", gesamtFm);
                    PreparePosRefPaletten(r, gesamtFm);
                    // Collis go only to the type-6 report whose BelegHandle is the order's own
                    // document handle.
                    var rueckmeldung = gesamtFm.Rueckmeldungen.Find(b => b.RueckmeldungTyp == 6 && b.BelegHandle == gesamtFm.FaBeleg.BelegHandle);
                    if (rueckmeldung != null) ColliManager.AddCollis(r, rueckmeldung);
                });
        }

        private Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg GetFaBeleg(int faBelId)
        {
            // A missing ReferenzBelID becomes 0 through GetValueOrDefault, and the null returned
            // here makes PrepareGesamtFm throw.
            if (faBelId <= 0) return null;

            // With reactivation on, a finished order is handed to the manager for reactivation;
            // otherwise a finished order raises error 25020.
            if (ReactivateFaIfRequired)
                this.FaBelegManager.ReactivateIfRequired(Mandant, faBelId, this.MitUnterbaugruppen);
            else
            {
                if (FertigungsAuftragProvider.AuftragBeendet(this.Mandant, faBelId))
                    throw new OfficeLineException(25020, $"Fertigungsauftrag {faBelId} ist bereits beendet.");
            }

            return this.FaBelegManager.GetFaBeleg(Mandant, faBelId, this.MitUnterbaugruppen);
        }

        protected override void Preparing()
        {
            if (_mergeMode)
            {
                // References with the same order, article, variant and storage place share one
                // GesamtFm with summed quantities. For example, references of 3 and 5 give one
                // report of 8, while without merge mode they give two reports of 3 and 5.
                var posRefGroups =
                    from p in VorbereiteterBeleg.Positionen.Where(p => p.PosType == MdePositionsType.PpsReferenzNummer)
                    from r in p.Referenzen
                    group r by new
                        {
                            FaBelId = r.ReferenzBelID.GetValueOrDefault(),
                            Artikelnummer = r.Parent.Artikelnummer,
                            Auspraegung = r.Parent.AuspraegungID,
                            VonPlatz = r.Parent.LagerPlatzID
                        };

                foreach (var posRGroup in posRefGroups)
                {
                    PrepareGesamtFm(posRGroup.Key.FaBelId, posRGroup.AsEnumerable());
                }

                return;
            }

            var posRefs =
                from p in VorbereiteterBeleg.Positionen.Where(p => p.PosType == MdePositionsType.PpsReferenzNummer)
                from r in p.Referenzen
                select r;

            // Without merge mode, each reference gets its own GesamtFm.
            foreach (var posRef in posRefs)
            {
                PrepareGesamtFm(posRef.ReferenzBelID.GetValueOrDefault(), new [] {posRef});
            }
        }

        protected override void Executing()
        {
            // Reports run in the order they were prepared; the first failure throws, and the
            // reports after it are not executed.
            foreach (GesamtFm gesamtFm in GesamtFms)
            {
                ExecutingGesamtFm(gesamtFm);

                //colli saving
                foreach (Rueckmeldung rm in gesamtFm.Rueckmeldungen.Where(b => b.RueckmeldungTyp == 6 &&
                                                                               b.RueckmeldungsHandle != 0))
                {
                    this.ColliManager.SaveCollis(rm);
                }
            }

            // The affected orders come from the header's FaBelID and ReferenzBelID. Only when both
            // are missing are they taken from the flattened reference positions, and Distinct
            // below drops duplicates.
            var affectedFaIds = new List<int>();
            if (VorbereiteterBeleg.FaBelID > 0) affectedFaIds.Add(VorbereiteterBeleg.FaBelID.GetValueOrDefault());
            if (VorbereiteterBeleg.ReferenzBelID > 0) affectedFaIds.Add(VorbereiteterBeleg.ReferenzBelID.GetValueOrDefault());

            if (!affectedFaIds.Any())
                affectedFaIds.AddRange(VorbereiteterBeleg.PositionenFlattern()
                    .Where(p => p.PosType == MdePositionsType.PpsReferenzNummer)
                    .SelectMany(p => p.Referenzen)
                    .Where(r => r.ReferenzBelID.GetValueOrDefault() > 0)
                    .Select(r => r.ReferenzBelID.GetValueOrDefault()));

            // The order ids are collected before this check, but with mode None no order is
            // finished.
            if (FaBeendenModus == FaBeendenMode.None) return;

            //fertigungsaufträge beenden
            foreach (int faBelId in affectedFaIds.Distinct())
            {
                // A material report may be prepared for ending the order; it is executed before
                // the order status is changed.
                var gfm = FaBelegManager.PrepareGesamtRueckmeldungMaterialForFaBeenden(Mandant, faBelId, ValidateEndUnterbaugruppen());
                if (gfm != null) ExecutingGesamtFm(gfm);

                PpsHelper.PrepareFaBeenden(Mandant, FaBelegManager, faBelId, FaBeendenModus, MitUnterbaugruppen);
            }
        }

        protected override void Executed()
        {
            // A failure while ending reactivated orders becomes an after-execute warning instead
            // of aborting the document.
            try
            {
                FaBelegManager.BeendenReactivated(Mandant, ValidateEndUnterbaugruppen());
            }
            catch (Exception ex)
            {
                this.AfterExecuteWarnings.Add(ex.Message);
            }

            foreach (GesamtFm gesamtFm in GesamtFms)
            {
                gesamtFm.Rueckmeldungen.ForEach(r =>
                    this.BelegResults.Add(new MdeBelegResult(MdeResultTyp.PPSRueckmeldung,
                        r.RueckmeldungsHandle.ToString())));

                // This runs once for each GesamtFm, and not at all when GesamtFms is empty.
                UpdateReferenzenStatus();
            }
        }

        /// <summary>
        /// References change only when the refreshed document counts as processed. References
        /// linked to a GesamtFm then receive the order handle, the same handle as their number, and
        /// the batch id.
        /// </summary>
        private void UpdateReferenzenStatus()
        {
            VorbereiteterBeleg.RefreshIstVerarbeitet(this.Autoverarbeiten);

            if (!VorbereiteterBeleg.IstVerarbeitet) return;

            foreach (var posRef in VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen))
            {
                GesamtFm gesFm = posRef.GetParameter<GesamtFm>("GesamtRueckmeldung");
                if (gesFm != null)
                {
                    posRef.BelIdELBELOR = gesFm.FaBeleg.BelegHandle;
                    posRef.BelegnummerELBELOR = gesFm.FaBeleg.BelegHandle.ToString();
                    // BelPosIdELBELOR receives the GesamtFm batch id, not a single report handle.
                    posRef.BelPosIdELBELOR = gesFm.BatchId;
                }

                posRef.IstVerarbeitet = VorbereiteterBeleg.IstVerarbeitet;
            }
        }

        /// <summary>
        /// Empty hook for subclasses, called for each reference that is linked to a GesamtFm.
        /// </summary>
        protected virtual void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, GesamtFm gesFm)
        {
        }

        /// <summary>
        /// Empty hook; a subclass can fill rmsToDelete here before the GesamtFm is built.
        /// </summary>
        protected virtual void PrepareRueckmeldungen2Delete(IEnumerable<MdeBelegPositionReferenz> referenzen)
        {
        }

        /// <summary>
        /// The keys are excluded from new reports through RueckmeldungIdsIgnore.
        /// </summary>
        protected RueckmeldungenContainerToDelete rmsToDelete = new RueckmeldungenContainerToDelete();

        #endregion

        #region stuff

        private void ExecutingGesamtFm(GesamtFm gesamtFm)
        {
            gesamtFm.Execute();
            // Errors always fail the report; warnings fail it only in automatic processing.
            if (gesamtFm.Errors.NumberOfErrors > 0 ||
                (this.Autoverarbeiten && gesamtFm.Errors.NumberOfWarnings > 0))
                throw new OfficeLineException(gesamtFm.Errors.GetDescriptionSummary());
        }

        /// <summary>
        /// A null list throws and an empty list returns null. The first reference supplies the
        /// article, employee and capture times for the whole group.
        /// </summary>
        private GesamtFm InitGesamtFm(Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg faBeleg, IEnumerable<MdeBelegPositionReferenz> posRefsGroup)
        {
            if (posRefsGroup == null) throw new ArgumentNullException("MdeBelegPositionReferenzen");
            if (!posRefsGroup.Any()) return null;

            var posRef = posRefsGroup.First();

            var gesamtFm = new GesamtFm(Mandant) { Config = this.GesamtFmConfig, MitUnterbaugruppenFertigmelden = MitUnterbaugruppen};

            // Nonzero base quantities are summed and converted with the first reference's article
            // into the base quantity type. For example, references of 2, 0 and 4 give 6.
            var menge = new MengenCalculator(posRef.Parent.ArtikelItem).GetMenge(
                            posRefsGroup.Where(b => b.MengeBasis != 0).Sum(pr => pr.MengeBasis.GetValueOrDefault()), ArtikelMengenart.ATMENGEBASIS);

            gesamtFm.Mitarbeiternummer = PpsFunctions.Mitarbeiternummer(Mandant, posRef.Parent.Parent.MdeErfasser);
            gesamtFm.RueckmeldungIdsIgnore.AddRange(rmsToDelete.Rueckmeldungen.Keys.ToList());
            gesamtFm.Prepare(faBeleg, menge, posRef.Parent.ArtikelItem, posRef.Parent.ArtikelVariantenItem);

            // Capture begin and end fall back to the document date when they are missing.
            var start = posRef.Parent.Parent.MdeErfassungBeginn ?? posRef.Parent.Parent.Belegdatum.GetValueOrDefault();
            var ende = posRef.Parent.Parent.MdeErfassungEnde ?? posRef.Parent.Parent.Belegdatum.GetValueOrDefault();

            gesamtFm.Rueckmeldungen.ForEach(r =>
            {
                // Type 1 reports keep their own start and end times.
                if (r.RueckmeldungTyp != 1)
                {
                    r.DatumZeitStart = start;
                    r.DatumZeitEnde = ende;
                }

                BuildPpsData.SetAbweichendesErfassungsdatum(posRef.Parent, r);
            });

            // Only types 2 and 7 get the flag userfield, where -1 means true, and a text prefix.
            // When both flags are set, an empty text becomes "Rüsten:" and then "Zusatzverbrauch
            // Rüsten:".
            if (IstRuesten || IstZusatzVerbrauch)
            {
                var acceptedRmTypes = new short[] { 2, 7 };
                var resRms = (from r in gesamtFm.Rueckmeldungen select r).Where(s => acceptedRmTypes.Contains(s.RueckmeldungTyp)).ToList();

                resRms.ForEach(r =>
                {
                    if (IstRuesten)
                    {
                        MdeBuildPpsRm.SetRueckmeldungUserfieldValue(this.Mandant, r, "USER_IstRuesten", -1 /*true*/);
                        r.Zusatztext = String.IsNullOrWhiteSpace(r.Zusatztext) ? "Rüsten:" : "Rüsten " + r.Zusatztext;
                    }
                    if (IstZusatzVerbrauch)
                    {
                        MdeBuildPpsRm.SetRueckmeldungUserfieldValue(this.Mandant, r, "USER_IstZusatzVerbrauch", -1 /*true*/);
                        r.Zusatztext = String.IsNullOrWhiteSpace(r.Zusatztext) ? "Zusatzverbrauch:" : "Zusatzverbrauch " + r.Zusatztext;
                    }
                });
            }

            var rm = gesamtFm.Rueckmeldungen.Find(r => r.RueckmeldungTyp == 6 && r.BelegHandle == faBeleg.BelegHandle);
            // Without a type-6 report for the order, no storage place is assigned.
            if (rm == null) return gesamtFm;

            // The storage items of all references are merged into one position, starting from the
            // first reference's storage place.
            var menge1 = new MengePositionItem { LagerPlatzId = posRef.Parent.LagerPlatzID };
            posRefsGroup.ForEach(p =>
            {
                BuildPpsData.SetMdePosReferenceToRm(p, rm);
                BuildPpsData.SetAbweichendesErfassungsdatum(p.Parent, rm);
                menge1.Add(p.ToMengePositionItem(p.Parent.LagerPlatzID));
            });

            var lpos = menge1.ToLagerPosition();
            // The order article's storage place is the fallback; if that is also 0, processing
            // stops with an exception.
            if (lpos.PlatzHandle == 0) lpos.PlatzHandle = faBeleg.ArtikelItem(Mandant).PlatzID.GetValueOrDefault();
            if (lpos.PlatzHandle == 0)
                throw new OfficeLineException("Für Fertigungsartikel " + faBeleg.Artikelnummer + " ist kein Ziellagerplatz im Fertigungsauftrag oder Artikelstamm hinterlegt.");
            // The position quantity is overwritten with the converted total.
            lpos.Menge = menge;
            rm.Lagerplaetze = new LagerPositionCollection { lpos };
            rm.LagerplatzHandle = lpos.PlatzHandle;

            //splitposition
            if (rm.Split != null)
            {
                // Only the split position that matches the first reference's article and variant
                // gets the same quantity and storage place.
                var splitPos = rm.Split.Positionen.Values.FirstOrDefault(p => p.Artikelnummer == posRef.Parent.Artikelnummer && p.AuspraegungsHandle == posRef.Parent.AuspraegungID);
                if (splitPos != null)
                {
                    splitPos.Menge = menge;
                    splitPos.Lagerplaetze = new LagerPositionCollection { lpos };
                    splitPos.LagerplatzHandle = lpos.PlatzHandle;
                }
            }

            return gesamtFm;
        }

        /// <summary>
        /// Returns true only for GF2 when the mode is neither SetStatusOffen nor
        /// SetStatusZuLagerlegen.
        /// </summary>
        private bool ValidateEndUnterbaugruppen()
        {
            var result = this.MitUnterbaugruppen;
            
            var cancelForStatus = new List<FaBeendenMode> {FaBeendenMode.SetStatusOffen,FaBeendenMode.SetStatusZuLagerlegen};
            if (result && cancelForStatus.Contains(FaBeendenModus))
                result = false;

            return result;
        }


        #endregion
    }
}
