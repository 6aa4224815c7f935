/*
 * Turns a mobile data-capture document into stock-count (Inventur) postings for one count list,
 * whose ID is read from the document's Empfaenger field. Initialize resolves the count list and
 * creates the Inventur and InventurManager objects. Preparing validates the document, then routes
 * each flattened position by type into the manager. Serial numbers found on other storage places
 * are collected in _lagerplatzBuchungContainer as correction transfers. Executing posts those
 * transfers first, then locks the storage places, executes the manager and deletes serial-number
 * records that have neither stock nor a count.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Mde.Builders.Inventur;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.Properties;
using belnetor.Shared;
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public class MdeBuildInventur : MdeBuildBase
    {
        /// <summary>
        /// Count-list ID parsed from the document's Empfaenger field in Initialize; every lookup
        /// and position in this class is keyed by it.
        /// </summary>
        protected int _zaehllisteId;
        protected IVBelegeItem _ivBeleg;
        protected Renlarex.OfficeLine.Wawi.LagerEngine.Inventur _inventur;
        protected InventurManager _invManager;
        /// <summary>
        /// Correction transfers collected while serial numbers are processed in Preparing;
        /// Executing posts them, and the serial-number detail methods read them to adjust stock
        /// values.
        /// </summary>
        protected List<LagerplatzBuchungContainer> _lagerplatzBuchungContainer;

        /// <summary>
        /// Returns null when the parameters have no entry under that key or when the entry is not
        /// of the expected type.
        /// </summary>
        protected static MdeInventurIgnoreReplaceInstruction GetIgnoreReplaceInstruction(Dictionary<string, object> parameters)
        {
            if (parameters.ContainsKey("MdeInventurIgnoreReplaceInstruction"))
                return parameters["MdeInventurIgnoreReplaceInstruction"] as MdeInventurIgnoreReplaceInstruction;
            return null;
        }

        #region "Overrides"

        /// <summary>
        /// Exceptions in this method are added to Errors and not rethrown, so on failure the
        /// count-list fields can stay unset.
        /// </summary>
        public override void Initialize(Mandant man, Int16 belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

            // The pre-builder pipeline is chosen by the document type, after base initialization
            // has set it.
            PreBuilders = PrebilderPipelineFactory.GetPipeline(this.MdeBelegart);

            try
            {
                int zlid;
                // A non-numeric Empfaenger cannot name a count list and stops initialization with
                // an error.
                if (!int.TryParse(mdeBeleg.Empfaenger, out zlid))
                    throw new OfficeLineException(string.Format(Resources.ErrInventurInvalidZaehllisteId, mdeBeleg.Empfaenger));

                _zaehllisteId = zlid;
                var jahr = VorbereiteterBeleg.Belegjahr.GetValueOrDefault();
                _ivBeleg = man.MainDevice.Entities.IVBelege.GetItem(jahr, man.Id, zlid);

                // When the count list is not found in the document year, the previous year is
                // tried once. For example, a document from 2024 can still use a count list created
                // in 2023.
                if(_ivBeleg == null)
                {
                    jahr--;
                    _ivBeleg = man.MainDevice.Entities.IVBelege.GetItem(jahr, man.Id, zlid);
                }

                if (_ivBeleg == null)
                    throw new OfficeLineException(string.Format(Resources.ErrInventurInvalidZaehllisteId, VorbereiteterBeleg.Empfaenger, VorbereiteterBeleg.Belegjahr.GetValueOrDefault()));

                // The year in which the count list was found replaces the document year before
                // Inventur and InventurManager are built, so both work on that year.
                VorbereiteterBeleg.Belegjahr = jahr;
                _inventur = new Renlarex.OfficeLine.Wawi.LagerEngine.Inventur(man, VorbereiteterBeleg.Belegdatum.GetValueOrDefault(), jahr);
                _inventur.Mandant = man;
                _invManager = new InventurManager(man, zlid, VorbereiteterBeleg.Belegjahr.GetValueOrDefault(), VorbereiteterBeleg.Belegdatum.GetValueOrDefault());
                _lagerplatzBuchungContainer = new List<LagerplatzBuchungContainer>();
            }
            catch (Exception ex)
            {
                Errors.AddException(ex);
            }
        }

        /// <summary>
        /// The base check must pass first, then the device licence for inventory capture; either
        /// failure returns false.
        /// </summary>
        protected override bool SecurityValidation()
        {
            if (!base.SecurityValidation())
                return false;

            if (!SecurityHelper.LicValidDevice(Mandant, Errors, "mobile Datenerfassung Handel", SecurityParameter.SecurityApps.InventurDevice, VorbereiteterBeleg.MachineID, MdeUser))
                return false;

            return true;
        }

        /// <summary>
        /// Builds the reference text that links an inventory entry back to its source document,
        /// device and position.
        /// </summary>
        private static string GetKorrekturText(MdeBelegPosition mdePos)
        {
            return string.Format("MdeBeleg: {0} MachineId: {1} MdePosId: {2}", mdePos.MdeBelID, mdePos.MachineID, mdePos.MdeBelPosID);
        }

        /// <summary>
        /// Only permanent inventory needs this step. Each storage place used by an article position
        /// is added to the count list before any quantities are recorded, and a place used by
        /// several positions is added once per position.
        /// </summary>
        private void PreparePermanent()
        {
            if (_invManager.InventurTyp != InventurTyp.Permanent)
                return;

            foreach (MdeBelegPosition pos in VorbereiteterBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Artikel))
            {
                InventurProvider.LagerplatzHinzufuegen(Mandant, _inventur, _zaehllisteId, _ivBeleg.InventurmethodeValue, pos.LagerPlatzID,
                    GetKorrekturText(pos), false);
            }
        }

        /// <summary>
        /// Collects an error for each article position whose article, variant and storage place
        /// also appear in another count list. An empty result means no conflicts.
        /// </summary>
        private ApplicationStateInfo CheckMdeBelegArtikelZaehlliste()
        {
            var stateInfo = new ApplicationStateInfo();
            foreach (MdeBelegPosition pos in VorbereiteterBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Artikel &&
                InventurProvider.InventurPosInOtherInventurExists(Mandant, _zaehllisteId, p.Artikelnummer, p.AuspraegungID, p.LagerPlatzID)))
            {
                stateInfo.AppendError(25020, string.Format(Resources.ErrInventurMultidefinitionArtikelLagerplatzAndereZaehlliste, pos.PosIndex,
                     pos.Artikelnummer, LagerData.LagerplatzToKurzbezeichnung(Mandant, pos.LagerPlatzID)));
            }
            return stateInfo;
        }

        /// <summary>
        /// A LagerPlatzID of 0 marks an article position without a storage place; each such
        /// position adds one error.
        /// </summary>
        private ApplicationStateInfo CheckMdeBelegArtikelLagerPlaetze()
        {
            var stateInfo = new ApplicationStateInfo();
            var emptyPlatzPos = VorbereiteterBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Artikel && p.LagerPlatzID == 0);
            foreach (MdeBelegPosition pos in emptyPlatzPos )
                stateInfo.AppendError(25020, string.Format(Resources.MsgMdePositionPrefix, pos.PosIndex) + " Lagerplatz nicht angegeben");
            return stateInfo;
        }

        /// <summary>
        /// A document that is already processed or already being edited is rejected outright. The
        /// two content checks then run in order, and each may stop processing.
        /// </summary>
        private void Validate()
        {
            if (Beleg.IstVerarbeitet || Beleg.IstBearbeitet)
                throw new OfficeLineException(Resources.ErrBelegBereitsVerarbeitet);

            ApplicationStateInfo stateInfo = CheckMdeBelegArtikelLagerPlaetze();
            // In automatic mode no one can confirm, so any error aborts at once.
            if (Autoverarbeiten && stateInfo.NumberOfErrors > 0)
                throw new OfficeLineException(stateInfo.GetDescriptionSummary());

            if (stateInfo.NumberOfErrors > 0)
            {
                // In interactive mode the user is asked. Any reply other than 6 aborts with the
                // same summary, while 6 accepts the listed problems and continues.
                short res = Message.DoMessageBox(250207030, stateInfo.GetDescriptionSummary());
                if (res != 6)
                    throw new OfficeLineException(stateInfo.GetDescriptionSummary());
            }

            stateInfo = CheckMdeBelegArtikelZaehlliste();
            if (Autoverarbeiten && stateInfo.NumberOfErrors > 0)
                throw new OfficeLineException(stateInfo.GetDescriptionSummary());

            if (stateInfo.NumberOfErrors > 0)
            {
                short res = Message.DoMessageBox(250207030, stateInfo.GetDescriptionSummary());
                if (res != 6)
                    throw new OfficeLineException(stateInfo.GetDescriptionSummary());
            }
        }

        /// <summary>
        /// Hook that subclasses can override. The default handles serial numbers that were scanned
        /// here but are in stock elsewhere.
        /// </summary>
        protected virtual void ProcessReplaceIgnore(MdeBelegPositionReferenz posRef, bool substractMenge)
        {
            ProcessMultipleSeriennummerErfassung(posRef, substractMenge);
        }

        /// <summary>
        /// Builds one replace instruction for every count-list position that holds this serial
        /// number. It also adds a position for each other storage place where the serial number is
        /// in stock.
        /// </summary>
        private List<MdeInventurIgnoreReplaceInstruction> CheckMultipleSeriennummer(MdeBelegPositionReferenz posRef, MdeBelegPositionReferenzSn refSn)
        {
            var instructions = new List<MdeInventurIgnoreReplaceInstruction>();
            var ivPos = InventurProvider.GetIVPositionenItemsWithSeriennummer(Mandant, _invManager, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, refSn.Seriennummer);
            var sbestand = LagerbestandData.GetSeriennummerBestand(Mandant, posRef.Parent.ArtikelItem, posRef.Parent.AuspraegungID, new[] { refSn.Seriennummer }, null);
            // Places equal to the scanned position's own storage place are excluded. A null stock
            // result skips the loop entirely.
            var lagerplatzenFromBestand = sbestand?.Where(b => b.LagerPlatzId != posRef.Parent.LagerPlatzID).Select(b => b.LagerPlatzId);
            if (lagerplatzenFromBestand != null)
            {
                foreach (var lp in lagerplatzenFromBestand)
                {
                    // Looks for the position at this place first in the collected list, then in
                    // the count list, and creates an unsaved new position only when both lookups
                    // fail.
                    var pos = ivPos.Find(b => b.ArtikelnummerValue == posRef.Parent.Artikelnummer && b.AuspraegungIDValue == posRef.Parent.AuspraegungID && b.PlatzID == lp);
                    if (pos == null) {
                        pos = InventurProvider.GetBelegPosition(Mandant, _zaehllisteId, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID, lp);
                    }
                    if (pos == null)
                    {
                        pos = new IVBelegePositionenItem();
                        pos.Artikelnummer = posRef.Parent.Artikelnummer;
                        pos.AuspraegungID = posRef.Parent.AuspraegungID;
                        pos.ZaehllisteID = _zaehllisteId;
                        pos.PlatzID = lp;
                    }
                    var ivPosNeu = pos;
                    // Keeps the list free of duplicates by article, variant and place, so one
                    // place yields at most one instruction.
                    if (!ivPos.Exists(b => b.ArtikelnummerValue == posRef.Parent.Artikelnummer && b.AuspraegungIDValue == posRef.Parent.AuspraegungID && b.PlatzID == lp))
                        ivPos.Add(ivPosNeu);
                }
            }

            // Every collected position gets Ignore = false here.
            foreach (var ivI in ivPos)
                instructions.Add(new MdeInventurIgnoreReplaceInstruction { ReplaceIVPos = ivI, Ignore = false });

            return instructions;
        }

        /// <summary>
        /// For each serial number, works through the positions that hold it and optionally
        /// subtracts one unit from each. Where a position is on another place, a correction
        /// transfer to the scanned place is queued.
        /// </summary>
        protected void ProcessMultipleSeriennummerErfassung(MdeBelegPositionReferenz posRef, bool substractMenge)
        {
            // A reference without serial numbers keeps its quantity unchanged.
            if (!posRef.Serien.Any())
                return;

            // The loop runs backwards so that RemoveAt(i) cannot shift serial numbers that have
            // not been visited yet.
            for (var i = posRef.Serien.Count - 1; i >= 0; i--)
            {
                var refSn = posRef.Serien[i];
                var instructions = CheckMultipleSeriennummer(posRef, refSn);
                foreach (var instruction in instructions)
                {
                    if(instruction.Ignore)
                    {
                        posRef.Serien.RemoveAt(i);
                    } else
                    {
                        // Each serial number is handled as a quantity of exactly one base unit on
                        // the instruction's storage place.
                        var mcalc = new MengenCalculator(posRef.Parent.ArtikelItem);
                        var posItem = new MengePositionItem
                        {
                            MengeBasis = 1,
                            LagerPlatzId = instruction.ReplaceIVPos.PlatzID,
                            Seriennummern = new SeriennummerPositionItemCollection
                            {
                                new SeriennummerPositionItem{Seriennummer = refSn.Seriennummer}
                            }
                        };

                        var sn = instruction.ReplaceIVPos.GetSerienNummer(refSn.Seriennummer);
                        // A serial number counts as already scanned only when the position has a
                        // record for it with a non-zero count.
                        bool serienNrScanned = sn != null && sn.GezaehltValue != 0;
                        // A place that differs from the scanned one means the unit is booked as a
                        // correction.
                        bool korrBuchung = instruction.ReplaceIVPos.PlatzID != posRef.Parent.LagerPlatzID;
                        if (substractMenge)
                            instruction.ReplaceIVPos.SubstructMenge(posItem, mcalc, korrBuchung, serienNrScanned);

                        if (instruction.ReplaceIVPos.PlatzID != posRef.Parent.LagerPlatzID)
                        {
                            // A null result queues no transfer.
                            LagerplatzBuchungContainer ltb = instruction.ReplaceIVPos.CreateSeriennummernKorrekturUmbuchung(Mandant, posItem, posRef.Parent.LagerPlatzID);
                            if(ltb != null)
                                _lagerplatzBuchungContainer.Add(ltb);

                        }
                    }

                }
            }
            // After processing, the reference quantity equals the number of serial numbers that
            // remain. For example, three scanned with one removed gives 2.
            posRef.MengeBasis = (decimal)posRef.Serien.Count;
        }

        /// <summary>
        /// For each reference, serial-number conflicts are resolved before the quantity is added,
        /// because that processing can change the reference's quantity. Permanent inventory then
        /// adds the other stock at the same storage place.
        /// </summary>
        protected virtual void AddPositionArtikel(MdeBelegPosition pos)
        {
            var mcalc = new MengenCalculator(pos.ArtikelItem);
            foreach (var posRef in pos.Referenzen)
            {
                ProcessReplaceIgnore(posRef, true);
                AddPositionArtikel(posRef, mcalc);
            }
            AddInventurlagerplatzbestaendePermanent(pos);
        }

        protected virtual IVBelegePositionenItem AddPositionArtikel(MdeBelegPositionReferenz posRef, MengenCalculator calc)
        {
            // Zero or missing quantity creates no count-list position, and null is returned.
            if (posRef.MengeBasis.GetValueOrDefault() == 0) 
                return null;

            IVBelegePositionenItem ivPosition = _invManager.GetPosition(Mandant, _zaehllisteId, posRef.Parent.Artikelnummer, posRef.Parent.AuspraegungID,
                                                                        posRef.Parent.LagerPlatzID, true, string.Format("MdeBeleg: {0} MachineId: {1} MdePosId: {2}", posRef.MdeBelID, posRef.MachineID, posRef.MdeBelPosID),
                                                                         false);
            // The book stock of serial-numbered items is raised before AddMenge, and the
            // per-serial stock values are set after it.
            AddIVPosSeriennummernDetails(ivPosition, posRef);
            ivPosition.AddMenge(Mandant, posRef.ToMengePositionItem(posRef.Parent.LagerPlatzID), calc);
            AddSeriennummernDetails(ivPosition, posRef);

            // Records the capturing user and device in user-defined fields of the inventory
            // position.
            ivPosition.UserDefinedFields["USER_MDEBearbeiter"].Value = VorbereiteterBeleg.MdeErfasser;
            ivPosition.UserDefinedFields["USER_MDEGeraetName"].Value = VorbereiteterBeleg.MachineID;

            return ivPosition;
        }

        /// <summary>
        /// An empty-place scan resets every count-list position on that storage place to zero.
        /// </summary>
        protected virtual void AddPositionEmptyLagerplatz(MdeBelegPosition pos)
        {
            var ivPositionen = _invManager.GetPositionen(Mandant, _zaehllisteId, pos.LagerPlatzID);

            // When the place has no positions yet, a placeholder position with article "EMPTY" and
            // variant 0 is created so that the empty count is still recorded.
            if (!ivPositionen.Any())
            {
                var ivPosition = _invManager.GetPosition(Mandant, _zaehllisteId, "EMPTY", 0, 
                                                            pos.LagerPlatzID, true, string.Format("MdeBeleg: {0} MachineId: {1} MdePosId: {2}", pos.MdeBelID, pos.MachineID, pos.MdeBelPosID), true);
                ivPosition.UserDefinedFields["USER_MDEBearbeiter"].Value = VorbereiteterBeleg.MdeErfasser;
                ivPosition.UserDefinedFields["USER_MDEGeraetName"].Value = VorbereiteterBeleg.MachineID;
                ivPositionen.Add(ivPosition);
            }

            foreach (IVBelegePositionenItem ivPosition in ivPositionen)
                SetLagerplatzInventurEmpty(ivPosition);
        }

        /// <summary>
        /// Overridable so that subclasses can change what counting a place as empty does to a
        /// position.
        /// </summary>
        protected virtual void SetLagerplatzInventurEmpty(IVBelegePositionenItem ivPosition)
        {
            ivPosition.ResetMenge();
        }

        /// <summary>
        /// Palette positions are routed here, and by default nothing is recorded for them.
        /// </summary>
        protected virtual void AddPositionPalette(MdeBelegPosition pos)
        {

        }

        /// <summary>
        /// Storage places are registered, purchase prices corrected and the document validated
        /// before any position is handled. Any exception is collected in Errors instead of being
        /// thrown.
        /// </summary>
        protected override void Preparing()
        {
            try
            {
                PreparePermanent();
                InventurProvider.KorrokturArtikelEkPreise(Mandant);

                Validate();
                foreach (MdeBelegPosition pos in VorbereiteterBeleg.PositionenFlattern())
                {
                    // A missing or zero origin place defaults to the position's own storage place.
                    if (pos.HerkunftsLPKennung.GetValueOrDefault() == 0)
                        pos.HerkunftsLPKennung = pos.LagerPlatzID;

                    // Each position goes to exactly one handler by type; other types are skipped.
                    if (pos.PosType == MdePositionsType.Artikel)
                        AddPositionArtikel(pos);

                    if (pos.PosType == MdePositionsType.Palette)
                        AddPositionPalette(pos);

                    if (pos.PosType == MdePositionsType.EmptyPosition)
                        AddPositionEmptyLagerplatz(pos);
                }
            }
            catch (Exception ex)
            {
                Errors.AddException(ex);
            }
        }

        /// <summary>
        /// Correction transfers are posted before the manager executes, so the serial numbers
        /// already sit on the counted places. Serial records are cleaned up last, after the
        /// inventory data exists.
        /// </summary>
        protected override void Executing()
        {
            ExecuteKorrekturUmbuchungen();
            // Each distinct storage place referenced by the document is locked once.
            InventurProvider.SperrLaegeplaetze(Mandant, VorbereiteterBeleg.PositionenFlattern().Select(p => p.LagerPlatzID).Distinct().ToArray());
            _invManager.Execute();
            ExecuteKorrekturIvPositionen();
        }

        protected override void Printing()
        {
            // The report printer for the capture log is read from a mandant property before base
            // printing uses it.
            PrinterBerichtMdeProtokoll = ConversionHelper.ToString(Mandant.PropertyManager.GetValue(250200472));
            base.Printing();
        }

        /// <summary>
        /// Deletes serial-number records on serial-numbered positions that have both zero stock and
        /// zero count.
        /// </summary>
        private void ExecuteKorrekturIvPositionen()
        {
            if (!_invManager.InventurPositionen.Any())
                return;

            foreach (var ivPos in _invManager.InventurPositionen.Values.Where(b => b.Seriennrpflichtig && b.RelatedIVBelegePositionenSerienNr.Any(sn => sn.LagerbestandValue == 0 && sn.GezaehltValue == 0)))
            {
                foreach (var sn in ivPos.RelatedIVBelegePositionenSerienNr.Where(sn => sn.LagerbestandValue == 0 && sn.GezaehltValue == 0))
                {
                    InventurProvider.SeriennummerDelete(Mandant, sn.ZaehllisteID, sn.Position, sn.Seriennummer);
                }
            }
        }

        private void ExecuteKorrekturUmbuchungen()
        {
            if (!_lagerplatzBuchungContainer.Any())
                return;

            // All queued transfers are saved in one stock job assigned to the employee mapped from
            // the capturing user; counts of postings and warnings are returned but not used
            // further.
            LagerJob lbookjob = LagerbuchungProvider.CreateLagerJob(Mandant, Mandant.GetMitarbeiternummer(VorbereiteterBeleg.MdeErfasser));
            lbookjob.Memo = "Inventur-Korrekturumbuchung(en) für Seriennummern";
            lbookjob.Standardtext = lbookjob.Memo;
            int numberofposted;
            int numberofwarnings;
            LagerbuchungProvider.SaveLagerbuchungen(Mandant, _lagerplatzBuchungContainer, lbookjob, TrotzWarnungSpeichern, Errors, out numberofposted,
                    out numberofwarnings);
        }

        /// <summary>
        /// For each scanned serial number, raises the position's book stock by 1 for every queued
        /// transfer that contains it. Serial numbers are compared without regard to case.
        /// </summary>
        private void AddIVPosSeriennummernDetails(IVBelegePositionenItem ivPos, MdeBelegPositionReferenz posRef)
        {
            const int lbestandIncrementValue = 1;
            if (!ivPos.Seriennrpflichtig) 
                return;
            if (!posRef.Serien.Any())
                return;

            //Finde Buchungen, die der Lagerplatzbestände erhöhen
            var plBuchungen = _lagerplatzBuchungContainer.Where(l => l.Artikelnummer == posRef.Parent.Artikelnummer && l.AuspraegungsHandle == posRef.Parent.AuspraegungID);
            foreach (MdeBelegPositionReferenzSn posRefSn in posRef.Serien)
            {
                //finde Buchung mit dieser SN
                foreach (LagerplatzBuchungContainer plBuchung in plBuchungen)
                {
                    if (!plBuchung.SerienNummernCollection.Exists(s => s.Seriennummer.ToUpper() == posRefSn.Seriennummer.ToUpper()))
                        continue;

                    ivPos.Buchbestand += lbestandIncrementValue;
                }
            }
        }

        /// <summary>
        /// Sets the stored stock to 1 on the position's record for each scanned serial number that
        /// appears in a queued transfer, compared without regard to case.
        /// </summary>
        private void AddSeriennummernDetails(IVBelegePositionenItem ivPos, MdeBelegPositionReferenz posRef)
        {
            const int lbestandIncrementValue = 1;
            if (!ivPos.Seriennrpflichtig) 
                return;

            if (!posRef.Serien.Any())
                return;

            //Finde Buchungen, die der Lagerplatzbestände erhöhen
            var plBuchungen = _lagerplatzBuchungContainer.Where(l => l.Artikelnummer == posRef.Parent.Artikelnummer && l.AuspraegungsHandle == posRef.Parent.AuspraegungID);
            foreach (string serienNr in posRef.Serien.Select(b => b.Seriennummer))
            {
                //finde Buchung mit dieser SN
                foreach (LagerplatzBuchungContainer plBuchung in plBuchungen)
                {
                    if (!plBuchung.SerienNummernCollection.Exists(s => s.Seriennummer.ToUpper() == serienNr.ToUpper()))
                        continue;

                    IVBelegePositionenSerienNrItem sn = ivPos.GetSerienNummer(serienNr);
                    sn.Lagerbestand = lbestandIncrementValue;
                        
                }
            }            
        }

        /// <summary>
        /// Permanent inventory only. Other articles or variants in stock on the same storage place
        /// are added to the count list when they are not on it yet.
        /// </summary>
        private void AddInventurlagerplatzbestaendePermanent(MdeBelegPosition pos)
        {
            if (_invManager.InventurTyp != InventurTyp.Permanent)
                return;

            // The filter keeps a stock entry when either the article or the variant differs from
            // the scanned position.
            var bestaende = LagerbestandData.GetLagerBestand(Mandant, null, 0, new[] { pos.LagerPlatzID }, null, false).Where(b => b.Artikelnummer != pos.Artikelnummer || b.AuspraegungID != pos.AuspraegungID);
            if (!bestaende.Any())
                return;

            IVBelegePositionenSet ivpositionen = InventurProvider.GetBelegPositionen(Mandant, _zaehllisteId, pos.LagerPlatzID);
            foreach (MengePositionItem best in bestaende)
            {             
                // Entries already on the count list for this place are skipped, so no second
                // position is requested for them.
                if (ivpositionen.Any(b => b.ArtikelnummerValue == best.Artikelnummer && b.AuspraegungIDValue == best.AuspraegungID))
                    continue;

                _invManager.GetPosition(Mandant, _zaehllisteId, best.Artikelnummer, best.AuspraegungID, best.LagerPlatzId, true, null, true);
            }    
        }

        #endregion "Overrides"
    }
}
