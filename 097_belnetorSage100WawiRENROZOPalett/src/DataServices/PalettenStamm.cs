/*
 * Loads one shipping unit, identified by number and year, through a PalettenManager and lets a
 * caller edit the quantities, batches and serial numbers of its selected position. It saves the
 * changes as a removal/re-entry pair of tracking events inside one database transaction. The
 * constructor builds the manager. Save compares against PaletteOri, which only Load(true) sets, so
 * Load must run first. Two methods copy batch and serial data between a position and a storage
 * assistant, linked by a Guid kept in the position's Parameters. Inactivation is split into a
 * prepare step that searches production feedback and an execute step that deletes feedback or
 * removes the unit from stock before marking it inactive.
 */
using belnetor.OfficeLine.Wawi.RENROZO.Paletten;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using TraceLog = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;
using ArtikelData = belnetor.Shared.Data.ArtikelData;
using ChargeItem = belnetor.Shared.Data.ChargeItem;
using belnetor.Sage100.Integration;
using Tools = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices
{
    /// <summary>
    /// Holds the loaded unit, its loaded snapshot and the manager that writes them. Each
    /// per-position method works on whichever position GetSelectedPalettePos returns.
    /// </summary>
    public class PalettenStamm
    {

        #region properties

        public Mandant Mandant { get; set; }
        /// <summary>
        /// The unit being edited. Load replaces it with the stored unit, so the empty instance
        /// created in the constructor is only a placeholder until then.
        /// </summary>
        public PaletteItem Palette { get; set; }
        /// <summary>
        /// Deep clone taken at load time. Save compares the edited unit against it and sends it as
        /// the removal event's unit.
        /// </summary>
        public PaletteItem PaletteOri { get; set; }
        public PalettenManager PalettenManager { get; set; }
        /// <summary>
        /// Collects errors copied from the manager or the storage helper. Save and
        /// ExecuteInaktivSetzen still complete when errors are present, so callers must inspect
        /// this collection themselves.
        /// </summary>
        public ApplicationStateInfo Errors { get; set; } = new ApplicationStateInfo();

        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public bool ReadOnly { get; set; }

        #endregion properties

        #region constructor

        public PalettenStamm(Mandant mandant, long versandeinheit, short belegjahr)
        {
            Mandant = mandant;
            Palette = new PaletteItem();
            Versandeinheit = versandeinheit;
            Belegjahr = belegjahr;
            // The manager has to exist before Load, because Load reads the unit through it.
            CreatePalettenManager(true);
        }
        #endregion constructor

        #region methods
        
        internal void CreatePalettenManager(bool silent)
        {
            // Quantities on positions may be changed and the unit's storage place is updated on
            // execution. Splitting the unit is not done.
            var behaviorConfig = new BehaviorConfig
            {
                IgnoreWarnungen = false,
                IstMengePalettenAenderbar = true,
                PalettenLagerplatzAktualizieren = true,
                WithSplit = false
            };

            if (silent)
                behaviorConfig.IgnoreWarnungen = false;


            // The manager is tied to the current user's employee number, to the ChangePalette
            // event type and to a fixed source label. Every event queued by Save is processed
            // under these settings.
            this.PalettenManager = new PalettenManager(
                Mandant,
                behaviorConfig,
                Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name),
                TrackingEventType.ChangePalette,
                "Versandeinheit-Stammdaten",
                null,
                "");
        }

        public bool Load(bool createBelegOriInstanz)
        {
            // Reads the unit and its positions for the stored number and year, and discards
            // whatever Palette held before.
            Palette = this.PalettenManager.GetPaletteStamm(this.Versandeinheit, this.Belegjahr);

            // Pass true before any Save. Without this snapshot there is nothing to compare against
            // and no unit for the removal event.
            if (createBelegOriInstanz)
                this.PaletteOri = Palette.Clone(true);

            // Always returns true, so a failed read shows up only as an exception from the
            // manager.
            return true;
        }

        public bool Save()
        {
            // When the edited unit deep-equals the snapshot, nothing is written. No transaction is
            // opened and no events are queued.
            if (ReflectionHelper.DeepCompare(Palette, PaletteOri)) return true;

            // Cleared only after the commit succeeds. This stops the catch block from rolling back
            // a transaction that has already been committed.
            bool rollback = true;

            try
            {
                // The editor and time are set before the unit is cloned into the re-entry event,
                // so that event carries them.
                Palette.StatusBearbeiter = Mandant.Benutzer.Name;
                Palette.StatusDatum = DateTime.Now;

                // Everything from here to the commit runs in one transaction, including the
                // manager's writes, which receive the same real connection and transaction in
                // Execute.
                Mandant.MainDevice.GenericConnection.BeginTransaction();

                // Recalculated inside the transaction so the re-entry clone below holds the final
                // quantities.
                Palette.Calculate(true);

                // A master-data change is tracked as a removal from the unit's storage place
                // followed by a re-entry on that same place. The two events must be queued in this
                // order. The removal carries the loaded snapshot, the re-entry the unit as changed.
                var trackingEventContainerBefore = new TrackingEventContainer(
                    Mandant,
                    Mandant.Benutzer.Name,
                    this.PalettenManager.VerursacherTyp,
                    this.PalettenManager.VerursacherTypDetaliert,
                    this.PalettenManager.VerursacherId,
                    this.PalettenManager.VerursacherMaschineId)
                {
                    EventTyp = TrackingEventType.ChangePalette,
                    QuellLagerPlatzId = Palette.LagerplatzID,
                    ZielLagerPlatzId = Palette.LagerplatzID,
                    Palette = PaletteOri.Clone(true),
                    LagerWirkung = PalLagerwirkung.Entnehmen
                };

                // Queued first, so the manager takes the old quantities off the place before it
                // books the new ones.
                this.PalettenManager.TrackingQueue.Enqueue(trackingEventContainerBefore);


                var trackingEventContainerAfter = new TrackingEventContainer(
                    Mandant,
                    Mandant.Benutzer.Name,
                    this.PalettenManager.VerursacherTyp,
                    this.PalettenManager.VerursacherTypDetaliert,
                    this.PalettenManager.VerursacherId,
                    this.PalettenManager.VerursacherMaschineId)
                {
                    EventTyp = TrackingEventType.ChangePalette,
                    QuellLagerPlatzId = Palette.LagerplatzID,
                    ZielLagerPlatzId = Palette.LagerplatzID,
                    Palette = Palette.Clone(true),
                    LagerWirkung = PalLagerwirkung.Einlagern
                };

                this.PalettenManager.TrackingQueue.Enqueue(trackingEventContainerAfter);

                // The queued events are processed in two steps: Prepare, then Execute on the open
                // transaction.
                this.PalettenManager.Prepare(null);

                this.PalettenManager.Execute(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction());

                // Manager errors do not stop the commit. They are copied to Errors and Save still
                // returns true.
                if (this.PalettenManager.Errors.Any())
                {                    
                    this.PalettenManager.Errors.CopyTo(this.Errors);
                }

                Mandant.MainDevice.GenericConnection.CommitTransaction();

                rollback = false;
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                if (rollback) Mandant.MainDevice.GenericConnection.RollbackTransaction();
                // The original exception reaches the caller after logging and the rollback.
                throw;
            }
        }
      
        /// <summary>
        /// Reapplies the position's current quantity unchanged, as produced by ToMengePosition,
        /// then recalculates the position and passes it to the manager. Returns silently when no
        /// position is selected.
        /// </summary>
        public void ChangePalettenPosMengeBasis()
        {
            try
            {
                var palPos = GetSelectedPalettePos();
                if (palPos == null) return;

                var menge = palPos.ToMengePosition();

                palPos.SetMenge(menge);
                palPos.Calculate();

                this.PalettenManager.ChangeManuellPalettePosStamm(palPos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets the position's base quantity to the total of its batch quantities.
        /// </summary>
        public void ChangePalettenPosChargeMenge()
        {
            try
            {
                var palPos = GetSelectedPalettePos();
                if (palPos == null) return;

                var menge = palPos.ToMengePosition();

                // For example, batches with 3 and 4.5 give a base quantity of 7.5. With no batches
                // the sum is 0.
                menge.MengeBasis = palPos.Chargen.Sum(p => p.Menge);

                palPos.SetMenge(menge);
                palPos.Calculate();

                this.PalettenManager.ChangeManuellPalettePosStamm(palPos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sets the base quantity to the number of serial numbers, one unit per serial.
        /// </summary>
        public void ChangePalettenPosSeriennummern()
        {
            try
            {
                var palPos = GetSelectedPalettePos();
                if (palPos == null) return;

                var menge = palPos.ToMengePosition();

                // For example, five serial entries give a base quantity of 5.
                menge.MengeBasis = palPos.Seriennummern.Count();

                palPos.SetMenge(menge);
                // The parent unit is recalculated without the flag used in Save, and before the
                // position itself.
                palPos.ParentPalette.Calculate(false);
                palPos.Calculate();

                this.PalettenManager.ChangeManuellPalettePosStamm(palPos);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Derives the base quantity from the entered quantity Menge according to the position's
        /// quantity type. When the type is null or none of the four handled values, the base
        /// quantity is kept as ToMengePosition returned it.
        /// </summary>
        public void ChangePalettenPosMenge()
        {
            try
            {
                var palPos = GetSelectedPalettePos();
                if (palPos == null) return;

                var menge = palPos.ToMengePosition();

                if (palPos.MengeArt != null)
                {
                    switch (palPos.MengeArt)
                    {
                        case belnetor.Shared.FromSage.ArtikelMengenart.Verkaufsmenge:
                            // Sales quantity is taken as the base quantity one to one.
                            menge.MengeBasis = palPos.Menge.GetValueOrDefault();
                            break;
                        case belnetor.Shared.FromSage.ArtikelMengenart.Verkaufsmenge_Umgerechnet_BME:
                            menge.MengeBasis = MengenCalculator.GetMengeBasis(
                                palPos.Menge.GetValueOrDefault(),
                                palPos.MengeVKUmrechnung.GetValueOrDefault(),
                                palPos.MengeVKNKS.GetValueOrDefault(),
                                0);
                            break;
                        case belnetor.Shared.FromSage.ArtikelMengenart.VK_Verpackungseinheit_Menge:
                            // The packaging quantity uses the product of both factors. For
                            // example, a sales factor of 2 and a packaging factor of 6 pass 12 to
                            // the calculator, with the packaging decimal places.
                            menge.MengeBasis = MengenCalculator.GetMengeBasis(
                                palPos.Menge.GetValueOrDefault(),
                                (palPos.MengeVKUmrechnung.GetValueOrDefault() * palPos.MengeVPUmrechnung.GetValueOrDefault()),
                                palPos.MengeVPNKS.GetValueOrDefault(),
                                0);
                            break;
                        case belnetor.Shared.FromSage.ArtikelMengenart.Lagermenge:
                            // Storage quantity is converted with the storage factor and the
                            // storage decimal places.
                            menge.MengeBasis = MengenCalculator.GetMengeBasis(
                                palPos.Menge.GetValueOrDefault(),
                                palPos.MengeLagerUmrechnung.GetValueOrDefault(),
                                palPos.MengeLagerNKS.GetValueOrDefault(),
                                0);
                            break;
                    }
                }

                palPos.SetMenge(menge);
                palPos.Calculate();

                this.PalettenManager.ChangeManuellPalettePosStamm(palPos);

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Copies batches and/or serial numbers from a saved storage assistant back onto the
        /// selected position. It returns without changes when there is no selection, no stored
        /// assistant Guid, no storage places, or no place with a quantity.
        /// </summary>
        internal void LagerAssistendDataToPalPos(bool charge, bool serienNr)
        {
            try
            {
                PalettePosItem palPos = GetSelectedPalettePos();
                if (palPos == null) return;

                string assiGuid = string.Empty;

                // The Guid is written by LagerassiGetStoredDataOfPalPos. A position that has never
                // been through the assistant has none.
                if (palPos.Parameters.ContainsKey("LagerassistentGuid"))
                    assiGuid = ConversionHelper.ToString(palPos.Parameters["LagerassistentGuid"]);

                if (string.IsNullOrEmpty(assiGuid))
                    return;

                var assi = new LagerassistentHandler(this.Mandant)
                {
                    LagerassistentGuid = new Guid(assiGuid),
                };

                assi.Load();

                LagerPositionCollection lagerplaetze = assi.LagerData.LagerplaetzeFillWithChildData();
                if (lagerplaetze is null || lagerplaetze.Count == 0) return;

                // Only the first place whose quantity and base quantity are both non-zero is used.
                // Batches and serials on any other place are ignored.
                LagerPosition lagerPosMitMenge = lagerplaetze.FirstOrDefault(lp => lp.Menge != decimal.Zero && lp.MengeBasis != decimal.Zero);
                if (lagerPosMitMenge is null) return;

                if (charge)
                {
                    // The existing batches are replaced as a whole, not merged.
                    palPos.Chargen.Clear();
                    lagerPosMitMenge.ChargenCollection.ForEach(c =>
                    {
                        var palChargeItem = new PalettePosChargeItem
                        {
                            Charge = c.Charge,
                            Menge = c.Menge,

                            Versandeinheit = palPos.Versandeinheit,
                            Belegjahr = palPos.Belegjahr,
                            StID = palPos.StID,
                            Timestamp = palPos.Timestamp
                        };

                        // A batch unknown for this article and variant is created in the master
                        // data, through the current connection and transaction, before the
                        // position refers to it.
                        if (!belnetor.RENROZO.Chargen.ChargeDataFunctions.ChargeExists(
                                Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                                Mandant.Id, palPos.Artikelnummer, palPos.AuspraegungID.GetValueOrDefault(), c.Charge))
                        {
                            var chargen = new List<ChargeItem>();

                            var chargeItem = ChargeData.Create(
                                Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                                Mandant.Id, palPos.Artikelnummer, palPos.AuspraegungID.GetValueOrDefault(), c.Charge,
                                c.Verfallsdatum.GetValueOrDefault());

                            if (chargeItem != null) chargen.Add(chargeItem);

                            ChargeData.Insert(
                                Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), chargen);
                        }

                        // The expiry date is kept in a parameter. LagerassiGetStoredDataOfPalPos
                        // reads it back when the assistant's batch has no valid date.
                        ParameterHelper.SetParameter(palChargeItem.Parameters, "PAL_POS_CH_Verfallsdatum", c.Verfallsdatum.GetValueOrDefault());

                        palPos.Chargen.Add(palChargeItem);
                    });

                    // Recomputes the base quantity as the sum of the new batch quantities.
                    ChangePalettenPosChargeMenge();
                }
                if (serienNr)
                {
                    // The clone keeps the serials already on the position. A serial still present
                    // in the assistant is re-added as its existing item, with that item's data and
                    // timestamp.
                    PalettePosSeriennummerItemCollection backUpCollection = palPos.Seriennummern.Clone();

                    palPos.Seriennummern.Clear();
                    foreach (var seriennummerItem in lagerPosMitMenge.SeriennummernEintraege)
                    {
                        if (backUpCollection.Exists(p => p.Seriennummer == seriennummerItem.Seriennummer))
                        {
                            palPos.Seriennummern.Add(backUpCollection.FirstOrDefault(p => p.Seriennummer == seriennummerItem.Seriennummer));
                        }
                        else
                        {
                            var palPosSeriennummmer = new PalettePosSerienNummerItem
                            {
                                Seriennummer = seriennummerItem.Seriennummer,
                                Versandeinheit = palPos.Versandeinheit,
                                Belegjahr = palPos.Belegjahr,
                                StID = palPos.StID
                            };

                            // New serials take the timestamp held in the assistant entry's bag
                            // when one exists, and otherwise the position's timestamp.
                            if (seriennummerItem.Bag.ExistParameter("Timestamp"))
                                palPosSeriennummmer.Timestamp = Tools.ConvertTimestampStringToByteArray(seriennummerItem.Bag.StringValues["Timestamp"]);
                            else
                                palPosSeriennummmer.Timestamp = palPos.Timestamp;

                            palPos.Seriennummern.Add(palPosSeriennummmer);
                        }
                    }

                    // Recomputes the base quantity as the new serial count.
                    ChangePalettenPosSeriennummern();

                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Fills a storage assistant from the selected position, restricted to the unit's storage
        /// place, and saves it. It then stores the assistant's Guid on the position for later
        /// calls. Returns early when nothing is selected or the article cannot be read.
        /// </summary>
        internal void LagerassiGetStoredDataOfPalPos(bool charge, bool serienNr)
        {
            try
            {
                PalettePosItem palPos = GetSelectedPalettePos();
                if (palPos == null) return;

                ArtikelItem artikel = ArtikelData.Get(
                    Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(),
                    Mandant.Id,
                    palPos.Artikelnummer);

                if (artikel == null) return;

                string lagerassistentGuid = string.Empty;

                if (palPos.Parameters.ContainsKey("LagerassistentGuid"))
                    lagerassistentGuid = ConversionHelper.ToString(palPos.Parameters["LagerassistentGuid"]);

                var assi = new LagerassistentHandler(this.Mandant);

                assi.InitArtikelData(palPos.Artikelnummer, palPos.AuspraegungID.GetValueOrDefault());
                // The assistant is set to allow removals and to work on data only.
                assi.DialogModus.SetModus(Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.DialogModusDetails.DialogModusFlags.EntnahmeAllowed);
                assi.DialogModus.SetModus(Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.DialogModusDetails.DialogModusFlags.DataOnly);

                // A stored Guid reloads the earlier assistant. Without one, a new assistant is
                // built from the article data alone.
                if (!string.IsNullOrEmpty(lagerassistentGuid))
                {
                    assi.LagerassistentGuid = new Guid(lagerassistentGuid);
                    assi.Load();
                }

                // Source and target are both the unit's own place, so the assistant books on one
                // place only.
                var platzHandle = (int)palPos.ParentPalette.LagerplatzID;
                assi.LagerData.LagerplatzHerkunftHandle = platzHandle;
                assi.LagerData.LagerplatzZielHandle = platzHandle;

                assi.InitLagerzuordnungDefault();
                // The loop runs backwards so that RemoveAt does not shift entries that have not
                // been checked yet. Afterwards only entries for the unit's place remain.
                for (int i = assi.LagerData.Lagerplaetze.Count - 1; i >= 0; i--)
                {
                    if (assi.LagerData.Lagerplaetze[i].PlatzHandle != platzHandle)
                        assi.LagerData.Lagerplaetze.RemoveAt(i);
                }

                // The total is handed over in storage units, converted from the position's entered
                // quantity.
                assi.LagerAufruferData.MengeGesamtLME =
                    palPos.MengenCalculator.GetMenge(
                        palPos.Menge.GetValueOrDefault(),
                        belnetor.Shared.FromSage.ArtikelMengenart.Lagermenge);

                // Quantity type, decimal places and conversion factors are copied from the article
                // so the assistant converts quantities the same way the position does.
                assi.MengenUmrechnung.MengeArt = (ArtikelMengenart)ConversionHelper.ToInt16(palPos.MengeArt.GetValueOrDefault());
                assi.MengenUmrechnung.DezimalstellenBME = artikel.DezimalstellenBasis.GetValueOrDefault();
                assi.MengenUmrechnung.DezimalstellenLME = artikel.DezimalstellenLager.GetValueOrDefault();
                assi.MengenUmrechnung.MengenumrechnungLager2Basis = artikel.UmrechnungsFaktorLME.GetValueOrDefault();
                assi.MengenUmrechnung.DezimalstellenVkEk = artikel.DezimalstellenVK.GetValueOrDefault();
                assi.MengenUmrechnung.MengenumrechnungVkEk2Basis = artikel.UmrechnungsfaktorVK.GetValueOrDefault();
                assi.MengenUmrechnung.MengeneinheitErfassung = palPos.Mengeneinheit;

                var lagerPos = palPos.ToMengePosition().ToLagerPosition();

                // A batch without a valid expiry date takes the date stored under
                // PAL_POS_CH_Verfallsdatum on the position's batch with the same name.
                lagerPos.ChargenCollection.ForEach(c =>
                {
                    if (!c.Verfallsdatum.HasValue || !DateTimeHelper.IsValidDate(c.Verfallsdatum))
                        c.Verfallsdatum = ConversionHelper.ToDateTime(palPos.Chargen.FirstOrDefault(p => p.Charge == c.Charge).Parameters["PAL_POS_CH_Verfallsdatum"]);
                });

                lagerPos.SeriennummernEintraege.ForEach(s =>
                {
                    // Each serial carries its position item's timestamp, converted to a string and
                    // Base64-encoded, in its bag.
                    s.Bag.StringValues["Timestamp"] = StringExtensions.Base64Encode(Tools.ConvertTimestampByteArrayToString(palPos.Seriennummern.FirstOrDefault(p => p.Seriennummer == s.Seriennummer).Timestamp));
                });

                // The position's base quantity is converted to storage units for the assistant
                // entry.
                lagerPos.Menge = palPos.MengenCalculator.GetMenge(
                        palPos.MengeBasis.GetValueOrDefault(),
                        belnetor.Shared.FromSage.ArtikelMengenart.Lagermenge);

                SetLagerplatzBezeichnung(lagerPos);

                // Removal and receipt lists are cleared only when the position brings serials, so
                // that earlier assistant entries are replaced and not added to.
                if (lagerPos.SeriennummernEintraege != null &&
                    lagerPos.SeriennummernEintraege.Count > 0)
                {
                    assi.LagerData.SeriennummernEntnahme.Clear();
                    assi.LagerData.SeriennummernZugang.Clear();
                }

                if (lagerPos.ChargenCollection != null &&
                    lagerPos.ChargenCollection.Count > 0)
                {
                    assi.LagerData.ChargenEntnahme.Clear();
                    assi.LagerData.ChargenZugang.Clear();
                }

                var lagerPosNew = new LagerPosition();

                // For articles without place assignment, the entry goes into the general place
                // list. Otherwise it goes into the removal assignment list, and is added directly
                // when that list is empty.
                if (!assi.ArtikelData.Lagerplatzzuordnung)
                {
                    lagerPosNew = assi.LagerplaetzeAddLagerPos(assi.LagerData.Lagerplaetze, lagerPos);
                }
                else
                {
                    if (assi.LagerData.LagerplaetzeZuordnungEntnahme?.Count == 0)
                    {
                        lagerPosNew = lagerPos;
                        assi.LagerData.LagerplaetzeZuordnungEntnahme.Add(lagerPosNew);
                    }
                    else
                        lagerPosNew = assi.LagerplaetzeAddLagerPos(assi.LagerData.LagerplaetzeZuordnungEntnahme, lagerPos);
                }

                if (lagerPosNew != null)
                {
                    // A missing stock handle is looked up by mandant, article, variant and place.
                    // The serial and batch removals below are tied to it.
                    if (lagerPosNew.BestandsHandle == 0)
                    {
                        string sql = "select BestandsId from ELBELORLagerplatzBestaende with (readuncommitted) where Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND PlatzId = @PlatzHandle";
                        lagerPosNew.BestandsHandle = Mandant.MainDevice.ExecuteScalar<int>(sql, new { Mandant = Mandant.Id, palPos.Artikelnummer, palPos.AuspraegungID, lagerPos.PlatzHandle });
                    }

                    // Serials are registered as removals only when requested and when the entry
                    // has any.
                    if (serienNr && lagerPosNew.SeriennummernEintraege?.Count > 0)
                        lagerPosNew.SeriennummernEintraege.ForEach(s =>
                        {
                            assi.LagerData.SeriennummernEntnahme.Add(s,
                                lagerPosNew.PlatzHandle, lagerPosNew.Kurzbezeichnung, lagerPosNew.BestandsHandle);
                        });

                    // Batches are likewise registered as removals on the entry's place and short
                    // name. The added batch item returned by TryAdd is not used.
                    if (charge && lagerPosNew.ChargenCollection?.Count > 0)
                        lagerPosNew.ChargenCollection.ForEach(c =>
                        {
                            ChargenPosition chgPos = null;
                            assi.LagerData.ChargenEntnahme.TryAdd(c,
                                lagerPosNew.PlatzHandle, lagerPosNew.Kurzbezeichnung, out chgPos);
                        });
                }

                assi.Save();

                // Saved on the position so that LagerAssistendDataToPalPos and later calls here
                // reload this same assistant.
                palPos.Parameters["LagerassistentGuid"] = assi.LagerassistentGuid.ToString();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Fills the short name and the full name of a place. A handle of 0 leaves both unchanged.
        /// </summary>
        private void SetLagerplatzBezeichnung(LagerPosition pos)
        {
            if (pos.PlatzHandle == 0)
                return;

            pos.Kurzbezeichnung = Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, pos.PlatzHandle);
            pos.Platzbezeichnung = Sage100.Integration.Lager.LagerData.LagerplatzToPlatzbezeichnung(Mandant, pos.PlatzHandle);
        }

        /// <summary>
        /// Returns the first position whose IsSelected parameter converts to true, or null when
        /// none does. Callers treat null as "nothing to do".
        /// </summary>
        public PalettePosItem GetSelectedPalettePos()
        {
            PalettePosItem palPos = null;
            palPos = this.Palette.Positionen.FirstOrDefault(rp => ConversionHelper.ToBoolean(rp.Parameters["IsSelected"]));

            return palPos;
        }

        /// <summary>
        /// Runs only for one production variant, and only for an active unit in stock that belongs
        /// to a production order and has exactly one position. It returns when the order is already
        /// finished.
        /// </summary>
        public void PrepareInaktivSetzen(int rueckmeldungID, int rueckmeldungBatchID)
        {
            try
            {
                string varianten = belnetor.RENROZO.ProduktionFunctions.GetVarianteProduktion(
                            this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id);

                if (varianten != "Bauknecht PPS") return;

                if (!this.Palette.Aktiv) return;
                if (!this.Palette.IstInBestand) return;
                if (!(this.Palette.ProdAuftragNr > 0 && this.Palette.Positionen.Count == 1)) return;


                var ppsFa = Mandant.MainDevice.Entities.PpsFaBelege.GetItem(this.Palette.ProdAuftragNr.GetValueOrDefault(), Mandant.Id);
                if (ppsFa.IstBeendet) return;

                var palPos = this.Palette.Positionen.FirstOrDefault();

                // Only feedback entries with Typ 6 are searched.
                var finalRueckmeldungen = PalettenDataPps.GetRueckmeldungen(Mandant, this.Palette.Versandeinheit, this.Palette.Belegjahr).Where(p => p.Typ == 6);

                var batchIds = PalettenDataPps.GetBatchIds(Mandant, this.Palette.ProdAuftragNr.GetValueOrDefault(), this.Palette.Versandeinheit, this.Palette.Belegjahr);

                foreach (var rueckmeldung in finalRueckmeldungen)
                {
                    foreach (var batchId in batchIds)
                    {
                        var pr = Mandant.MainDevice.Entities.PpsRueckmeldungen.GetItem(rueckmeldung.RueckmeldungId, batchId, Mandant.Id);
                        // Looks for a feedback entry whose good quantity is at least the
                        // position's quantity in storage units. For example, a good quantity of
                        // 100 matches a position of 80.
                        if(pr.MengeGutValue >= palPos.MengenCalculator.GetMenge(palPos.MengeBasis.GetValueOrDefault(), belnetor.Shared.FromSage.ArtikelMengenart.Lagermenge))
                        {
                            rueckmeldungID = pr.RueckmeldungID;
                            rueckmeldungBatchID = pr.BatchID;
                            // Leaves only the batch loop. The outer loop goes on with the next
                            // feedback entry.
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Deleting the production feedback takes precedence. Removal from stock is done only when
        /// no deletion is requested. In both cases the unit is then reloaded and marked inactive.
        /// </summary>
        public void ExecuteInaktivSetzen(int rueckmeldungID, int rueckmeldungBatchID, bool mitLagerEntnahme, bool mitPpsFMLoeschen)
        {
            bool isRunning = true;

            try
            {
                if (mitPpsFMLoeschen)
                {
                    var rm = new Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung();
                    rm.Init(this.Mandant);
                    // When the feedback entry cannot be loaded, nothing is deleted and
                    // inactivation goes on.
                    if (rm.Load(rueckmeldungID, rueckmeldungBatchID))
                    {
                        rm.Delete(false, false);
                    }
                }
                else if (mitLagerEntnahme)
                {
                    // The manager's behavior is switched to removal before the helper books the
                    // unit out of its place.
                    PalettenManager.BehaviorConfig.SetLagerWirkung(PalLagerwirkung.Entnehmen);

                    var palettenStammLagerHelper = new PalettenStammLagerHelper(this.Mandant, this.Palette, this.PalettenManager);
                    palettenStammLagerHelper.Prepare();
                    palettenStammLagerHelper.Execute();

                    if (palettenStammLagerHelper.Errors.Count > 0)
                        palettenStammLagerHelper.Errors.CopyTo(this.Errors);
                }

                // Reread through the manager after the removal, so the flag is set on the stored
                // unit.
                var tempPal = this.PalettenManager.GetPaletteStamm(this.Palette.Versandeinheit, this.Palette.Belegjahr);

                tempPal.Aktiv = false;

                // Runs on the connection's current transaction. No transaction is begun or
                // committed in this method.
                this.PalettenManager.Execute(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction());

                if (this.PalettenManager.Errors.Count > 0)
                    this.PalettenManager.Errors.CopyTo(this.Errors);

                if(isRunning)
                {

                    isRunning = false;
                }
            }
            catch(Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                if(isRunning)
                {
                    isRunning = false;
                }
            }
        }

        #endregion methods
    }
}
