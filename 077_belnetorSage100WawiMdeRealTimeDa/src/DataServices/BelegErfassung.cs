/*
 * Holds one MDE document being edited for a client and loads it by a composite key parsed from a
 * record-key string. Load can keep a deep clone of the document so that Save can skip documents
 * that have not changed. Most edit methods act on the one reference position whose "IsSelected"
 * parameter is true, found by GetSelectedReferenzPos, and return without effect when none is
 * found. SetArtikel fills that position from article master data and calls ChangeMengeart, which
 * sets the unit through ChangeMengeneinheit and then calls ChangeMenge to recompute base
 * quantities and parent totals. The two storage-assistant methods copy assistant data into the
 * reference position, or build and save assistant data from it.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Devices;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.Shared.Core.ServiceModel;
using System;
using System.Collections.Generic;
using System.Linq;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;
using ArtikelData = belnetor.Shared.Data.ArtikelData;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.DataServices
{
    /// <summary>
    /// Loaded and edited state is kept in the properties below, so Load must run before any method
    /// that reads Beleg.Positionen on stored data.
    /// </summary>
    public class BelegErfassung
    {

        /// <summary>
        /// Working copy that every edit method changes; after construction it is an empty document
        /// until Load replaces it.
        /// </summary>
        public MdeBeleg       Beleg      { get; set; }
        /// <summary>
        /// Snapshot taken by Load(true), compared with Beleg in Save to decide whether anything
        /// needs to be written.
        /// </summary>
        public MdeBeleg       BelegOri   { get; set; }
        public Mandant        Mandant    { get; set; }
        /// <summary>
        /// Passed unchanged to both the read in Load and the write in Save, so both use the same
        /// table mode.
        /// </summary>
        public TableMode      SaveMode   { get; set; }
        public MdeBelegAppDesignerKey       RecordKey  { get; set; }
        public bool           ReadOnly   { get; set; }
        public bool           HatPalettenlizenz { get; set; }
        public short          BelegJahr { get; set; }
        /// <summary>
        /// A value of 0 makes the storage-assistant copy target the source place
        /// (HerkunftsLPKennung); in LagerassiGetStoredDataOfMdeRefPos, values of 0 or above book
        /// serials and batches as receipts and negative values book them as withdrawals.
        /// </summary>
        public int            BelegartLagerbewegungsrichtung { get; set; }

        /// <summary>
        /// Overwrites an existing entry or adds a new one, so a name never appears twice; the value
        /// is stored as object.
        /// </summary>
        public void SetParameter<T>(string name, T prm)
        {
            if (Parameters.ContainsKey(name))
                Parameters[name] = prm;
            else
                Parameters.Add(name, prm);

        }

        public ApplicationStateInfo Errors { get; set; } = new ApplicationStateInfo();
    
        public Dictionary<string, object> Parameters { get; } = new Dictionary<string, object>();

        /// <summary>
        /// Returns default(T) when the name is missing or its value is null; otherwise it casts
        /// directly, so a boxed int asked for as long throws InvalidCastException instead of
        /// converting.
        /// </summary>
        public T GetParameter<T>(string name)
        {
            if (Parameters.ContainsKey(name) && Parameters[name] == null)
                return default(T);

            if (Parameters.ContainsKey(name))
                return (T)Parameters[name];

            return default(T);
        }


        /// <summary>
        /// Only the first key parsed from the record-key string is kept; Beleg stays a blank
        /// document until Load is called.
        /// </summary>
        public BelegErfassung(Mandant mandant, string recordKey, TableMode saveMode, short belegJahr)
        {
            Mandant = mandant;
            Beleg = new belnetor.Mde.MdeBeleg();
            SaveMode = saveMode;
            BelegJahr = belegJahr;
            RecordKey = AppDesignerHelper.GetMdeBelegKeys(new Renlarex.Shared.RealTimeData.Common.NamedParameter() { Name = "RecordKey", Value = recordKey }).FirstOrDefault();
        }

        /// <summary>
        /// Reads through the main device's current connection and transaction with the key parts
        /// from RecordKey; returns true or throws, never false.
        /// </summary>
        public bool Load(bool createBelegOriInstanz)
        {
            Beleg = MdeBelegeData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, RecordKey.SessionID, RecordKey.MachineID, RecordKey.MdeBelID, SaveMode);
            if (Beleg == null) throw new OfficeLineException("MDE-Beleg laden fehlgeschlagen");
            // The clone is what lets Save report success without writing when nothing was edited.
            if (createBelegOriInstanz) BelegOri = Beleg.Clone(true);
            return true;
        }

        /// <summary>
        /// Returns false with error 25020 in Errors when validation fails, true when saved or
        /// unchanged, and rethrows database failures after rollback.
        /// </summary>
        internal bool Save()
        {
            if (Beleg.Belegjahr.GetValueOrDefault() == 0)
            {
                Errors.Add(new ApplicationStateInfoItem(25020, "Belegjahr fehlt", "MDE-Beleg speichern", ApplicationStateSeverity.Error));
                return false;
            }
            if (string.IsNullOrWhiteSpace(Beleg.MdeBelegkennzeichen))
            {
                Errors.Add(new ApplicationStateInfoItem(25020, "MDE-Belegkennzeichen fehlt", "MDE-Beleg speichern", ApplicationStateSeverity.Error));
                return false;
            }
            // An unchanged document returns true before the status fields are stamped, so a no-op
            // save does not alter them.
            if (ReflectionHelper.DeepCompare(Beleg, BelegOri))
                return true;
  
            // Stays true until the commit has succeeded, so the catch block rolls back only a
            // transaction that is still open.
            var toCommit = true;
            try
            {
                // Status user and date are set before the transaction begins, so they are part of
                // the saved row.
                Beleg.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                Beleg.StatusDatum = DateTime.Now;
                Mandant.MainDevice.GenericConnection.BeginTransaction();
                MdeBelegeData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Beleg, SaveMode);
                Mandant.MainDevice.GenericConnection.CommitTransaction();
                toCommit = false;
                return true;
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                if (toCommit)
                    Mandant.MainDevice.GenericConnection.RollbackTransaction();
                throw;
            }
        }

        /// <summary>
        /// Fills the selected reference position's parent from the article master; it does nothing
        /// when no reference is selected or it has no parent position.
        /// </summary>
        internal void SetArtikel()
        {
            if (GetSelectedReferenzPos() is MdeBelegPositionReferenz mdePosRef && mdePosRef.Parent is MdeBelegPosition mdePos)
            {
                var belegart = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Beleg.MdeBelegkennzeichen);
                var artikel = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, mdePos.Artikelnummer);
                // The variant is matched by AuspraegungID and is null when the article has no
                // variant with that ID.
                mdePos.SetArtikel(artikel, artikel.Varianten.FirstOrDefault(b => b.AuspraegungID == mdePos.AuspraegungID));
                mdePos.MengeBasiseinheit = artikel.Basismengeneinheit;
                mdePos.MengeBasisNKS = artikel.DezimalstellenBasis.GetValueOrDefault();
                var mengenart = (ArtikelMengenart)belegart.MengeArt;
                // A document type MengeArt of -1 is mapped to the base unit before it is applied.
                if (mengenart == (ArtikelMengenart)(-1))
                    mengenart = ArtikelMengenart.Basismengeneinheit;
                // Runs before the quantities are zeroed below, so the unit fields are set first
                // and the quantities then start again from 0.
                ChangeMengeart(mengenart);
                mdePos.Liefertermin = Beleg.Belegdatum.GetValueOrDefault().Date;
                mdePos.LagerPlatzID = artikel.PlatzID.GetValueOrDefault();
                mdePos.HerkunftsLPKennung = mdePos.LagerPlatzID;
                mdePos.Menge = 0;
                mdePos.MengeBasis = 0;
                // Numbers the new position one past the current count of positions, e.g. 4 with
                // three positions present.
                mdePos.PosIndex = Beleg.Positionen.Count + 1;

                // The reference copies the zeroed quantities and the document's reference data so
                // that it matches its parent.
                mdePosRef.MengeBasis = mdePos.MengeBasis;
                mdePosRef.Menge = mdePos.Menge;
                mdePosRef.ReferenzBelID = Beleg.ReferenzBelID;
                mdePosRef.ReferenzTyp = Beleg.ReferenzTyp;
                mdePosRef.Referenznummer = Beleg.Referenznummer;

            }
        }

        /// <summary>
        /// A null or -1 argument keeps the position's current MengeArt; the reference's base
        /// quantity is kept and re-expressed in the resulting unit, and ChangeMenge then derives
        /// the base value and totals again.
        /// </summary>
        internal void ChangeMengeart(ArtikelMengenart? mengenart)
        {
            if ((GetSelectedReferenzPos() is MdeBelegPositionReferenz mdePosRef) &&
                (mdePosRef.Parent is MdeBelegPosition mdePos))
            {
                if (mengenart.HasValue && mengenart != (ArtikelMengenart)(-1))
                    mdePos.MengeArt = mengenart;
                ChangeMengeneinheit(mdePos, mdePos.MengeArt.GetValueOrDefault());
                mdePosRef.Menge = mdePos.MengenCalculator.GetMenge(mdePosRef.MengeBasis.GetValueOrDefault(), mdePos.MengeArt.GetValueOrDefault());
                ChangeMenge();
            }
        }

        /// <summary>
        /// Links the selected reference to the pallet named in its "PaletteID" parameter and
        /// returns at once when HasRVB is false or the parameter is absent.
        /// </summary>
        internal void ChangeVersandeinheit()
        {
            if (!BasicFunctions.HasRVB()) return;
            if (GetSelectedReferenzPos() is not MdeBelegPositionReferenz mdePosRef) return;
            if (!mdePosRef.Parameters.ContainsKey("PaletteID")) return;

            // A missing, empty or non-numeric value leaves versandeinheit at 0, which clears the
            // reference's pallets.
            int.TryParse(ConversionHelper.ToString(mdePosRef.Parameters["PaletteID"]), out int versandeinheit);

            if (versandeinheit == 0)
            {
                if (mdePosRef.Paletten.Any())
                    mdePosRef.Paletten.Clear();
            }
            else
            {
                // Finds the pallet position rows for the given pallet ID by joining pallets to
                // their positions on client, shipping unit and year.
                string sql = @"select pp.Versandeinheit, pp.Belegjahr, pp.StID
FROM abaPaletten p WITH(ReadUncommitted) 
inner join abaPalettenPos pp on pp.Mandant = p.Mandant and pp.Versandeinheit = p.Versandeinheit and pp.Belegjahr = p.Belegjahr
where pp.Mandant = @Mandant AND p.PalID = @palId";

                // The article filter is added only when the position has an article number;
                // otherwise any position on the pallet can match.
                if (!string.IsNullOrWhiteSpace(mdePosRef.Parent.Artikelnummer))
                    sql += "  and pp.Artikelnummer = @Artikelnummer and pp.AuspraegungID = @AuspraegungID";
                // Takes the first matching row; no row raises error 25020 with the pallet ID in
                // the message.
                MdeBelegPositionReferenzPal vsePos = Mandant.MainDevice.QueryFirstOrDefault<MdeBelegPositionReferenzPal>(
                    sql,
                    new { Mandant = Mandant.Id, palId = versandeinheit, Artikelnummer = mdePosRef.Parent.Artikelnummer, AuspraegungID = mdePosRef.Parent.AuspraegungID }
                    ) ?? throw new OfficeLineException(25020, string.Format("Versandeinheit {0} nicht gefunden.", versandeinheit));
                // Only the first pallet entry is created or updated; further entries, if any, keep
                // their old data.
                if (!mdePosRef.Paletten.Any())
                    mdePosRef.AddPalette(vsePos.Versandeinheit, vsePos.Belegjahr, vsePos.StID);
                else
                {
                    mdePosRef.Paletten[0].Versandeinheit = vsePos.Versandeinheit;
                    mdePosRef.Paletten[0].Belegjahr = vsePos.Belegjahr;
                    mdePosRef.Paletten[0].StID = vsePos.StID;
                }

                mdePosRef.Paletten[0].Menge = mdePosRef.Menge;
                mdePosRef.Paletten[0].MengeBasis = mdePosRef.MengeBasis;
            }
        }

        /// <summary>
        /// Sets unit name, decimals and conversion factor to base for the given quantity type,
        /// reloading the article on each call, including the recursive fallbacks; a type with no
        /// matching case leaves the fields unchanged.
        /// </summary>
        internal void ChangeMengeneinheit(MdeBelegPosition mdePos, ArtikelMengenart mengenart)
        {
          
            var artikel = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, mdePos.Artikelnummer);

            switch(mengenart)
            {
                case ArtikelMengenart.Basismengeneinheit:
                    mdePos.Mengeneinheit   = artikel.Basismengeneinheit;
                    mdePos.MengeNKS        = artikel.DezimalstellenBasis.GetValueOrDefault();
                    mdePos.MengeUmrechnung = 1;
                    break;
                case ArtikelMengenart.Verkaufsmengeneinheit:
                    mdePos.Mengeneinheit   = artikel.Verkaufsmengeneinheit;
                    mdePos.MengeNKS        = artikel.DezimalstellenVK.GetValueOrDefault();
                    // A missing or zero sales factor becomes 1, and an empty sales unit name falls
                    // back to the base unit.
                    mdePos.MengeUmrechnung = artikel.UmrechnungsfaktorVK.GetValueOrDefault() != 0 ? artikel.UmrechnungsfaktorVK.GetValueOrDefault() : 1;
                    if (string.IsNullOrWhiteSpace(mdePos.Mengeneinheit)) ChangeMengeneinheit(mdePos, ArtikelMengenart.Basismengeneinheit);
                    break;
                case ArtikelMengenart.Verpackungseinheit:
                    mdePos.Mengeneinheit   = artikel.VerpackungseinheitVK;
                    mdePos.MengeNKS        = artikel.DezimalstellenVK.GetValueOrDefault();
                    // The packaging factor is a product of two factors: packaging-to-sales 10 and
                    // sales-to-base 6 give 60, while a packaging factor of 0 counts as 1 and gives
                    // 6.
                    mdePos.MengeUmrechnung = artikel.UmrechnungsfaktorVPVK.GetValueOrDefault() != 0 ? artikel.UmrechnungsfaktorVPVK.GetValueOrDefault() : 1;
                    mdePos.MengeUmrechnung *= artikel.UmrechnungsfaktorVK.GetValueOrDefault() != 0 ? artikel.UmrechnungsfaktorVK.GetValueOrDefault() : 1;
                    if (mdePos.MengeUmrechnung == 0) mdePos.MengeUmrechnung = 1;
                    // An empty packaging unit falls back first to the sales unit and then, if that
                    // is also empty, to the base unit.
                    if (string.IsNullOrWhiteSpace(mdePos.Mengeneinheit)) ChangeMengeneinheit(mdePos, ArtikelMengenart.Verkaufsmengeneinheit);
                    if (string.IsNullOrWhiteSpace(mdePos.Mengeneinheit)) ChangeMengeneinheit(mdePos, ArtikelMengenart.Basismengeneinheit);
                    break;
                // The storage unit branch uses the storage-to-base conversion factor.
                case ArtikelMengenart.Lagermengeneinheit:
                    mdePos.Mengeneinheit   = artikel.Lagermengeneinheit;
                    mdePos.MengeNKS        = artikel.DezimalstellenLager.GetValueOrDefault();
                    mdePos.MengeUmrechnung = artikel.UmrechnungsFaktorLME.GetValueOrDefault() != 0 ? artikel.UmrechnungsFaktorLME.GetValueOrDefault() : 1;
                    if (string.IsNullOrWhiteSpace(mdePos.Mengeneinheit)) ChangeMengeneinheit(mdePos, ArtikelMengenart.Basismengeneinheit);
                    break;
                
            }
        }

        /// <summary>
        /// Converts the selected reference's quantity to base and then sums over all references,
        /// e.g. references with 3 and 5 give the parent Menge 8.
        /// </summary>
        internal void ChangeMenge()
        {
            if (GetSelectedReferenzPos() is not MdeBelegPositionReferenz mdePosRef) return;
            if (mdePosRef.Parent is not MdeBelegPosition mdePos) return;
            
            mdePosRef.MengeBasis = mdePos.MengenCalculator.GetMengeBasis(mdePosRef.Menge.GetValueOrDefault(), mdePos.MengeArt.GetValueOrDefault());
            mdePos.Menge         = mdePos.Referenzen.Sum(p => p.Menge);
            mdePos.MengeBasis    = mdePos.Referenzen.Sum(p => p.MengeBasis);

            // Only a single batch or single pallet is kept in step; with several, none of them is
            // adjusted.
            if (mdePosRef.Chargen.Count == 1) mdePosRef.Chargen[0].Menge = mdePosRef.MengeBasis;
            if (mdePosRef.Paletten.Count == 1)
            {
                mdePosRef.Paletten[0].Menge = mdePosRef.Menge;
                mdePosRef.Paletten[0].MengeBasis = mdePosRef.MengeBasis;
            }
        }

        /// <summary>
        /// Copies batches, serials and place from a saved storage assistant into the selected
        /// reference; it needs a stored assistant GUID, and a value that is not a GUID makes the
        /// Guid constructor throw FormatException.
        /// </summary>
        internal void LagerAssistendDataToRefPos(bool charge, bool serienNr)
        {
            if (GetSelectedReferenzPos() is not MdeBelegPositionReferenz posRef) return;
            string lagerassistent = string.Empty;
            if (posRef.Parameters.ContainsKey("LagerassistentGuid"))
                lagerassistent = ConversionHelper.ToString(posRef.Parameters["LagerassistentGuid"]);

            if (string.IsNullOrEmpty(lagerassistent)) return;

            

            LagerassistentHandler assi = new LagerassistentHandler(Mandant) { LagerassistentGuid = new Guid(lagerassistent) };
            assi.Load();
            var tmpLP = assi.LagerData.LagerplaetzeFillWithChildData();
            if (tmpLP == null || tmpLP.Count == 0) return;

            // Uses the first storage place that has both a non-zero quantity and a non-zero base
            // quantity; if there is none, nothing is copied.
            var lagerPos = tmpLP.FirstOrDefault(lp => lp.Menge != 0 && lp.MengeBasis != 0);
            if (lagerPos == null)
            
                return;
            
            
            if (charge)
            {
                // Lists are cleared before copying, so the reference ends with exactly the
                // assistant's batches and serials.
                posRef.Chargen.Clear();
                lagerPos.ChargenCollection.ForEach(c => posRef.AddCharge(c.Charge, c.Menge));
            }
            if (serienNr)
            {
                posRef.Serien.Clear();
                lagerPos.SeriennummernEintraege.ForEach(s => posRef.Serien.Add(new MdeBelegPositionReferenzSn() { Seriennummer = s.Seriennummer }));
            }
            // Direction 0 stores the assistant's place as the source place; any other value stores
            // it as the target place.
            if (this.BelegartLagerbewegungsrichtung == 0)
                posRef.Parent.HerkunftsLPKennung = lagerPos.PlatzHandle;
            else
                posRef.Parent.LagerPlatzID = lagerPos.PlatzHandle;
        }

        /// <summary>
        /// Builds storage-assistant data for the selected reference and saves it; it reuses the
        /// assistant stored in the "LagerassistentGuid" parameter when one exists.
        /// </summary>
        internal void LagerassiGetStoredDataOfMdeRefPos(bool charge, bool serienNr)
        {
            if (GetSelectedReferenzPos() is not MdeBelegPositionReferenz posRef) return;
            string lagerassistent = string.Empty;
            if (posRef.Parameters.ContainsKey("LagerassistentGuid"))
                lagerassistent = ConversionHelper.ToString(posRef.Parameters["LagerassistentGuid"]);
            // The target place is used unless the direction is 0 and a source place is set, in
            // which case the source place is used.
            int platzHandle = posRef.Parent.LagerPlatzID;
            if (this.BelegartLagerbewegungsrichtung == 0 && posRef.Parent.HerkunftsLPKennung.GetValueOrDefault() != 0)
                platzHandle = posRef.Parent.HerkunftsLPKennung.GetValueOrDefault();
            LagerassistentHandler assi = new LagerassistentHandler(Mandant);
            assi.InitArtikelData(posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID);
            assi.DialogModus.SetModus(DialogModusDetails.DialogModusFlags.mdeErfassung);
            assi.DialogModus.SetModus(DialogModusDetails.DialogModusFlags.Bewegung);
            if (!string.IsNullOrEmpty(lagerassistent))
            {
                assi.LagerassistentGuid = new Guid(lagerassistent);
                assi.Load();
            }
            assi.LagerData.LagerplatzHerkunftHandle = platzHandle;
            assi.LagerData.LagerplatzZielHandle = platzHandle;
            assi.InitLagerzuordnungDefault(); // wichtig! sonst kommt Laufzeitfehler in abaUpdateArtikelLagerbewegung - Constraint tabin_Chargenpositionen
            // Runs backwards so that RemoveAt does not shift entries that are still to be checked;
            // only the chosen place remains.
            for (int i = assi.LagerData.Lagerplaetze.Count - 1; i >= 0; i--)
            {
                if (assi.LagerData.Lagerplaetze[i].PlatzHandle != platzHandle)
                    assi.LagerData.Lagerplaetze.RemoveAt(i);
            }
            // The total is given in the storage unit, derived from the reference's base quantity.
            assi.LagerAufruferData.MengeGesamtLME = posRef.Parent.MengenCalculator.GetMenge(posRef.MengeBasis.GetValueOrDefault(),
                                                                                             ArtikelMengenart.Lagermengeneinheit);
            // Converts the position's quantity type through Int16 into the engine's own enum type.
            assi.MengenUmrechnung.MengeArt = (Renlarex.OfficeLine.Engine.ArtikelMengenart)ConversionHelper.ToInt16(posRef.Parent.MengeArt.GetValueOrDefault());
            assi.MengenUmrechnung.DezimalstellenBME = posRef.Parent.ArtikelItem.DezimalstellenBasis.GetValueOrDefault();
            assi.MengenUmrechnung.DezimalstellenLME = posRef.Parent.ArtikelItem.DezimalstellenLager.GetValueOrDefault();
            assi.MengenUmrechnung.MengenumrechnungLager2Basis = posRef.Parent.ArtikelItem.UmrechnungsFaktorLME.GetValueOrDefault();
            assi.MengenUmrechnung.DezimalstellenVkEk = posRef.Parent.ArtikelItem.DezimalstellenVK.GetValueOrDefault();
            assi.MengenUmrechnung.MengenumrechnungVkEk2Basis = posRef.Parent.ArtikelItem.UmrechnungsfaktorVK.GetValueOrDefault();
            assi.MengenUmrechnung.MengeneinheitErfassung = posRef.Parent.Mengeneinheit;

            var lagerPos = posRef.ToMengePositionItem(platzHandle).ToLagerPosition();
            lagerPos.Menge = posRef.Parent.MengenCalculator.GetMenge(posRef.MengeBasis.GetValueOrDefault(),
                                                                     ArtikelMengenart.Lagermengeneinheit);
            SetLagerplatzBezeichnung(lagerPos);
            // Existing serial and batch lists are emptied only when the reference brings its own,
            // so they are rebuilt from it below.
            if (lagerPos.SeriennummernEintraege != null && lagerPos.SeriennummernEintraege.Count > 0)
            {
                assi.LagerData.SeriennummernEntnahme.Clear();
                assi.LagerData.SeriennummernZugang.Clear();
            }
            if (lagerPos.ChargenCollection != null && lagerPos.ChargenCollection.Count > 0)
            {
                assi.LagerData.ChargenEntnahme.Clear();
                assi.LagerData.ChargenZugang.Clear();
            }
            LagerPosition lagerPosNew = new LagerPosition();
            // Without place assignment the position is merged into the place list; with it, it
            // goes into the withdrawal assignment list and is added directly when that list is
            // empty.
            if (!assi.ArtikelData.Lagerplatzzuordnung)
                lagerPosNew = assi.LagerplaetzeAddLagerPos(assi.LagerData.Lagerplaetze, lagerPos);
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
                // A missing stock handle is looked up by client, article, variant and place.
                if (lagerPosNew.BestandsHandle == 0)
                {
                    string sqlCmd = "select BestandsId from ELBELORLagerplatzBestaende with (readuncommitted) where Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND PlatzId = @PlatzHandle";

                    lagerPosNew.BestandsHandle = Mandant.MainDevice.ExecuteScalar<int>(sqlCmd, new { Mandant = Mandant.Id, Artikelnummer = posRef.Parent.Artikelnummer, AuspraegungID = posRef.Parent.AuspraegungID, PlatzHandle = lagerPos.PlatzHandle });
                }
                if (serienNr && lagerPosNew.SeriennummernEintraege?.Count > 0)
                {
                    lagerPosNew.SeriennummernEintraege.ForEach(s =>
                    {
                        // Direction 0 or above books the serials as receipts, and a negative
                        // direction books them as withdrawals; the batches below follow the same
                        // rule.
                        if (this.BelegartLagerbewegungsrichtung >= 0)
                            assi.LagerData.SeriennummernZugang.Add(s, lagerPosNew.PlatzHandle, lagerPosNew.Kurzbezeichnung, lagerPosNew.BestandsHandle);
                        else
                            assi.LagerData.SeriennummernEntnahme.Add(s, lagerPosNew.PlatzHandle, lagerPosNew.Kurzbezeichnung, lagerPosNew.BestandsHandle);
                    });

                }
                if (charge && lagerPosNew.ChargenCollection?.Count > 0)
                {
                    lagerPosNew.ChargenCollection.ForEach(c =>
                    {
                        ChargenPosition chargenPos = null;
                        if (this.BelegartLagerbewegungsrichtung >= 0)
                            assi.LagerData.ChargenZugang.TryAdd(c, lagerPosNew.PlatzHandle, lagerPosNew.Kurzbezeichnung, out chargenPos);
                        else
                            assi.LagerData.ChargenEntnahme.TryAdd(c, lagerPosNew.PlatzHandle, lagerPosNew.Kurzbezeichnung, out chargenPos);
                    });

                }
            }

            // The GUID is written back after saving so that later calls, including
            // LagerAssistendDataToRefPos, load this same assistant.
            assi.Save();
            posRef.Parameters["LagerassistentGuid"] = assi.LagerassistentGuid.ToString();
        }

        /// <summary>
        /// Place handle 0 leaves both names unchanged.
        /// </summary>
        private void SetLagerplatzBezeichnung(LagerPosition pos)
        {
            if (pos.PlatzHandle == 0) return;
            pos.Kurzbezeichnung  = belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToKurzbezeichnung(Mandant, pos.PlatzHandle);
            pos.Platzbezeichnung = belnetor.Sage100.Integration.Lager.LagerData.LagerplatzToPlatzbezeichnung(Mandant, pos.PlatzHandle);
        }
        /// <summary>
        /// Searches the references of all positions in order and returns the first one flagged as
        /// selected, or null when none is flagged.
        /// </summary>
        internal MdeBelegPositionReferenz GetSelectedReferenzPos()
        {
            MdeBelegPositionReferenz mdePosRef = null;

            mdePosRef = Beleg.Positionen.SelectMany(p => p.Referenzen).FirstOrDefault(rp => ConversionHelper.ToBoolean(rp.Parameters["IsSelected"]));

            return mdePosRef;
        }

    }
}
