/*
 * Creates and books shipping units (Versandeinheiten) for labeling items tied to a production
 * order (Pps), a purchase or sales document (Ek/Vk), or no document at all (Manuell). A
 * constructor loads the EtikettierungItems for the chosen area. Start, Stop and ChangeDetails
 * change those items and persist them through UpdateItems, which also stops or creates the VE
 * label job. CreateVersandeinheit runs in a fixed order: Prepare builds one palette per item
 * through the shared PalettenManager, Execute writes the collected charges and serial numbers and
 * then runs the PalettenManager, and booking is last. The charge and serial dictionaries and the
 * AbfBelege cache persist across calls on the same instance.
 */
using belnetor.RENROZO;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;
using ChargeData = belnetor.Shared.Data.ChargeData;
using SeriennummerData = belnetor.Shared.Data.SeriennummerData;
using ChargeGeneratorsFactory = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.ChargeGeneratorsFactory;
using SeriennummerGeneratorsFactory = belnetor.Sage100.Wawi.RENROZO.Seriennummern.Helper.SeriennummerGeneratorsFactory;
using belnetor.Sage100.Wawi.RENROZO.Verarbeitung;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Devices.Main;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    /// <summary>
    /// Holds one labeling session for a client (Mandant); every pallet operation of an instance
    /// goes through the same PalettenManager, so pending pallets and errors carry over between
    /// calls.
    /// </summary>
    public class EtikettierungManager
    {
        #region Properties
        public EtikettierungBereich EtikettierungBereich { get; private set; }
        public Renlarex.OfficeLine.Engine.Mandant Mandant { get; private set; }
        public List<EtikettierungItem> EtikettierungItems { get; } = new List<EtikettierungItem>();
        /// <summary>
        /// VE label job records of the session; UpdateItems creates a new job only while this list
        /// is empty, so at most one job is added per instance.
        /// </summary>
        public List<VEEtikettenJobItem> EtikettenJobItems { get; } = new List<VEEtikettenJobItem>();
        public PalettenManager PalettenManager { get; private set; }
        /// <summary>
        /// Cache of loaded Ek/Vk documents keyed by BelId, so several items on the same document
        /// load it only once.
        /// </summary>
        public Dictionary<int, Beleg> AbfBelege { get; } = new Dictionary<int, Beleg>();
        /// <summary>
        /// Generated charges waiting to be inserted, keyed by CollectionKey; the key prevents a
        /// charge generated for two items from being added twice.
        /// </summary>
        public Dictionary<string, belnetor.Shared.Data.ChargeItem> ChargenToInsertIfNotExists { get; } = new Dictionary<string, belnetor.Shared.Data.ChargeItem>();
        /// <summary>
        /// Generated serial numbers waiting to be inserted, keyed by CollectionKey in the same way
        /// as the charges.
        /// </summary>
        public Dictionary<string, belnetor.Shared.Data.SeriennummerItem> SeriennummernToInsertIfNotExists { get; } = new Dictionary<string, belnetor.Shared.Data.SeriennummerItem>();
        #endregion

        #region private Fields
        /// <summary>
        /// Pallets created by the current CreateVersandeinheit call; the booking step walks only
        /// this list.
        /// </summary>
        private readonly List<PaletteItem> _paletten = new List<PaletteItem>();
        #endregion

        #region Constructors
        /// <summary>
        /// Ohne Pps Bezug.
        /// </summary>
        public EtikettierungManager(Renlarex.OfficeLine.Engine.Mandant mandant)
        {
            // Manual mode loads no items; InitEtikettierungItemDefault can add a placeholder item
            // afterwards.
            this.InitData(mandant, EtikettierungBereich.Manuell);
        }

        /// <summary>
        /// Explizite Etikettierung.
        /// </summary>
        public EtikettierungManager(Renlarex.OfficeLine.Engine.Mandant mandant, int belId, int belPosId, EtikettierungBereich etikettierungBereich)
        {
            // The area decides how belId and belPosId are read: Pps uses only belId, Ek/Vk uses
            // both, and any other area throws in InitDataEtikettierungItems.
            this.InitData(mandant, etikettierungBereich, belId, belPosId);
        }

        /// <summary>
        /// Abgleich Scanner ComPort mit Arbeitsplatzkonfiguration + offenem Fertigungsauftrag Arbeitsplatz.
        /// Nur Pps.
        /// </summary>
        public EtikettierungManager(Renlarex.OfficeLine.Engine.Mandant mandant, string comPortInput, EtikettierungBereich etikettierungBereich)
        {
            // The port text is looked up in upper case, so "com3" and "COM3" find the same
            // configuration; a null port throws NullReferenceException before the lookup.
            var etikettierungCommApItem = EtikettierungCommApData.Get(mandant, comPortInput.ToUpper());
            if (etikettierungCommApItem is null || string.IsNullOrWhiteSpace(etikettierungCommApItem.Arbeitsplatz)) throw new OfficeLineException(25020, "Wert aus CommPort ('" + comPortInput + "') nicht konfiguriert.");
            var startedPpsBelIds = EtikettierungData.GetStartedPps(mandant, etikettierungCommApItem.Arbeitsplatz);
            // Fails unless at least one production order is started on the workstation mapped to
            // this port.
            if (!startedPpsBelIds.Any()) throw new OfficeLineException(25020, "Kein aktiver Fertigungsauftrag auf Arbeitsplatz " + etikettierungCommApItem.Arbeitsplatz);
            // When several orders are started on the workstation, only the first id returned is
            // labeled, and position 0 is passed because Pps ignores the position.
            this.InitData(mandant, etikettierungBereich, startedPpsBelIds.FirstOrDefault(), 0);
        }
        #endregion

        #region private InitData
        /// <summary>
        /// Base initialisation shared by all constructors; each manager gets its own
        /// PalettenManager built with a default BehaviorConfig.
        /// </summary>
        private void InitData(Renlarex.OfficeLine.Engine.Mandant mandant, EtikettierungBereich etikettierungBereich)
        {
            this.Mandant = mandant;
            this.PalettenManager = new PalettenManager(this.Mandant, new BehaviorConfig());
            this.EtikettierungBereich = etikettierungBereich;
        } // InitData
        private void InitData(Renlarex.OfficeLine.Engine.Mandant mandant, EtikettierungBereich etikettierungBereich, int belId, int belPosId)
        {
            // Mandant and PalettenManager must be set before items are loaded, because the loaders
            // read this.Mandant and this.EtikettierungBereich.
            this.InitData(mandant, etikettierungBereich);
            this.InitDataEtikettierungItems(belId, belPosId);
        } // InitData
        private void InitDataEtikettierungItems(int belId, int belPosId)
        {
            switch (this.EtikettierungBereich)
            {
                // Production orders load all their items plus the existing VE label job for that
                // order.
                case EtikettierungBereich.Pps:
                    this.EtikettierungItems.AddRange(EtikettierungData.GetPps(this.Mandant, belId));
                    if (!this.EtikettierungItems.Any()) throw new OfficeLineException(25020, string.Format("Fertigungsauftrag {0} kann nicht ermittelt werden.", belId));
                    // The job is added before UpdateItems can run, so a later Start on a Pps
                    // manager saves no second job.
                    this.EtikettenJobItems.Add(VEEtikettenJobData.Get(this.Mandant, belId));
                    break;
                case EtikettierungBereich.Ek:
                case EtikettierungBereich.Vk:
                    // Ek/Vk items are loaded for a single document position.
                    this.EtikettierungItems.AddRange(EtikettierungData.GetEkVk(this.Mandant, belId, belPosId, this.EtikettierungBereich));
                    if (!this.EtikettierungItems.Any()) throw new OfficeLineException(25020, string.Format("Fertigungsauftrag {0} kann nicht ermittelt werden.", belId));
                    break;
                default:
                    throw new OfficeLineException(25020, string.Format("Etikettierungsbereich {0} wird nicht unterstützt.", this.EtikettierungBereich));
            }
        } // InitDataEtikettierungItems
        #endregion

        #region public Methods
        /// <summary>
        /// Marks every item active and applies only the overrides given; a blank workstation or
        /// printer keeps the item's value, and a null, zero or negative quantity keeps MengeVE,
        /// because a lifted comparison with null yields false.
        /// </summary>
        public void Start(string arbeitsplatz = null, string printer = null, decimal? mengeJeVersandeinheit = null)
        {
            this.EtikettierungItems.ForEach(c =>
            {
                c.Status = EtikettierungStatus.Aktiv;
                if (!string.IsNullOrWhiteSpace(arbeitsplatz)) c.Arbeitsplatz = arbeitsplatz;
                if (!string.IsNullOrWhiteSpace(printer)) c.Printer = printer;
                if (mengeJeVersandeinheit > 0) c.MengeVE = (decimal)mengeJeVersandeinheit;
            });
            // Persisting here also creates the VE label job when none exists yet.
            this.UpdateItems();
        } // Start
        public void Stop()
        {
            // Persisting Beendet items also stops the VE label job of each item's BelId in
            // UpdateItems.
            this.EtikettierungItems.ForEach(c => c.Status = EtikettierungStatus.Beendet);
            this.UpdateItems();
        } // Stop
        #region CreateVersandeinheit.
        /// <summary>
        /// Prepare + Execute.
        /// Neue eigene PalettenManager Trans (ohne Tablet-EtikettJob-Übergabe)
        /// </summary>
        public void CreateVersandeinheit()
        {
            // Clearing first keeps a second call from booking the pallets of the previous call
            // again; the charge and serial dictionaries are not cleared here.
            this._paletten.Clear();
            this.CreateVersandeinheitPrepare();
            this.CreateVersandeinheitExecute();
            // Booking needs the pallets to be executed first, so this step must stay last.
            this.CreateVersandeinheitExecuteBuchung();
        } // CreateVersandeinheit
        /// <summary>
        /// VE löschen. ! Neue Trans !
        /// </summary>
        public void DeleteVersandeinheit(long versandeinheit, short belegjahr, bool setkennzeichendeleted, bool ownTrans)
        {
            // Looks up the palette and deletes it, passing both flags on; with ownTrans false the
            // delete runs inside a transaction the caller already opened, as ChangeVersandeinheit
            // does.
            this.PalettenManager.Delete(this.PalettenManager.GetPalette(versandeinheit, belegjahr), setkennzeichendeleted, ownTrans, true);
            // PalettenManager reports failures through Errors rather than exceptions, so they are
            // turned into an exception here.
            if (this.PalettenManager.Errors.Any()) throw new OfficeLineException(this.PalettenManager.Errors.GetDescriptionSummary());
        } // DeleteVersandeinheit
        /// <summary>
        /// VE in Bestand buchen. ! Neue Trans !
        /// </summary>
        public void ScanVersandeinheit(long versandeinheit, short belegjahr)
        {
            // Books the stored shipping unit into stock directly, regardless of the client's
            // configured scan setting; a unit that cannot be loaded or is already in stock stops
            // with an error.
            var palItem = this.PalettenManager.GetPaletteStamm(versandeinheit, belegjahr) ?? throw new OfficeLineException(25020, string.Format("Versandeinheit {0} kann nicht geladen werden.", versandeinheit));
            if (palItem.IstInBestand) throw new OfficeLineException(25020, string.Format("Versandeinheit {0} bereits in Bestand.", versandeinheit));
            this.CreateVersandeinheitExecuteBuchung(palItem, PalEtikettSofortScannenBuchen.BestandsBuchung);
        } // ScanVersandeinheit
        /// <summary>
        /// Rebuilds an existing shipping unit with a new quantity: for each item the unit is
        /// deleted, its matching position gets the new quantity, and it is prepared, executed and
        /// booked again inside one transaction per item.
        /// </summary>
        public void ChangeVersandeinheit(long versandeinheit, short belegjahr, decimal menge)
        {
            foreach (var item in this.EtikettierungItems)
            {
                // Stays true until the commit succeeds, so the finally block rolls back on any
                // exception and never after a commit.
                var ownTrans = true;
                try
                {
                    this.Mandant.MainDevice.GenericConnection.BeginTransaction();
                    // setkennzeichendeleted and ownTrans are both false, so the delete joins the
                    // transaction opened above.
                    this.DeleteVersandeinheit(versandeinheit, belegjahr, false, false);
                    var _pal = this.PalettenManager.GetPalette(versandeinheit, belegjahr);
                    // The position must carry the same article and variant as the item; otherwise
                    // nothing is changed and the transaction is rolled back.
                    var _palPos = _pal.Positionen.FirstOrDefault(pp => pp.Artikelnummer == item.Artikelnummer && pp.AuspraegungID == item.AuspraegungId) ?? throw new OfficeLineException(string.Format("Artikel {0}:{1} auf Versandeinheit {2}:{3} nicht gefunden.", item.Artikelnummer, item.AuspraegungId, versandeinheit, belegjahr));
                    item.MengeVE = menge;
                    // The item takes over the unit's storage place and, below, its first charge,
                    // so GetNewMengePositionItem reuses them instead of generating new ones.
                    item.PlatzID = _pal.LagerplatzID ?? 0;
                    if (_palPos.Chargen.Any()) item.Charge = _palPos.Chargen.FirstOrDefault().Charge;
                    // The new quantity is computed from the updated item and set on the stored
                    // position of the same unit, year and position id.
                    this.PalettenManager.GetPalettePosStamm(_palPos.Versandeinheit, _palPos.Belegjahr, _palPos.StID).SetMenge(this.GetNewMengePositionItem(item));
                    // Uses the parameterless Prepare, so the pending charges and serial numbers
                    // are not passed in here, unlike in CreateVersandeinheitPrepare.
                    this.PalettenManager.Prepare();
                    this.CreateVersandeinheitExecute();

                    // Booked into stock unconditionally, without reading the scan setting.
                    this.CreateVersandeinheitExecuteBuchung(_pal);
                    this.Mandant.MainDevice.GenericConnection.CommitTransaction();
                    ownTrans = false;
                }
                catch (Exception ex)
                {
                    TraceLog.LogException(ex);
                    // Rethrowing keeps the original stack trace; the rollback still happens in
                    // finally.
                    throw;
                }
                finally
                {
                    if (ownTrans) this.Mandant.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        } // ChangeVersandeinheit
        #endregion
        /// <summary>
        /// Komma-Separierte Drucker-Liste muss nicht geprüft werden. Wenn der im Tablet gesetzt wird, sind alle verfügbar
        /// </summary>
        public void ChangeDetails(string printer, decimal? mengeJeVersandeinheit)
        {
            this.EtikettierungItems.ForEach(c =>
            {
                c.Printer = printer;
                if (mengeJeVersandeinheit > 0) c.MengeVE = (decimal)mengeJeVersandeinheit;
            });
            this.UpdateItems();
        } // ChangeDetails
        /// <summary>
        /// Multiplies the item list so that each original item appears cloneCount times; for
        /// example 2 items and cloneCount 3 give 2 + 2 × 2 = 6 items, and values of 1 or less
        /// change nothing.
        /// </summary>
        public void CloneEtikettierungItems(short cloneCount)
        {
            if (cloneCount <= 1) return;
            // The snapshot is taken before the loop, so clones added in one pass are not cloned
            // again in the next.
            var cloneItems = this.EtikettierungItems.Select(e => e.Clone()).ToList();
            for (int i = 0; i < cloneCount - 1; i++)
            {
                // Each pass clones the snapshot again, so no two added items share an instance.
                this.EtikettierungItems.AddRange(cloneItems.Select(e => e.Clone()).ToList());
            }
        } // CloneEtikettierungItems
        /// <summary>
        /// Adds a single placeholder item for manual labeling with one label and the workstation
        /// read from client property 250203930.
        /// </summary>
        public void InitEtikettierungItemDefault()
        {
            this.EtikettierungItems.Add(new EtikettierungItem()
            { 
                AnzahlEtiketten = 1,
                Arbeitsplatz = ConversionHelper.ToString(this.Mandant.PropertyManager.GetValue(250203930))
            });
        } // InitEtikettierungItemDefault
        /// <summary>
        /// Returns false when any production order other than excludeBelId is already started on
        /// the workstation, and true when none is or the only one is excludeBelId.
        /// </summary>
        public static bool StartValidate(Renlarex.OfficeLine.Engine.Mandant mandant, string arbeitsplatz, int excludeBelId)
        {
            try
            {
                List<int> startedPpsBelIds = EtikettierungData.GetStartedPps(mandant, arbeitsplatz);
                if (startedPpsBelIds.Any(b => b != excludeBelId)) return false;
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        } // StartValidate
        /// <summary>
        /// Stops labeling and the VE label jobs for every started order on the workstation except
        /// excludeBelId; does nothing when no other order is started.
        /// </summary>
        public static void Stop(Renlarex.OfficeLine.Engine.Mandant mandant, string arbeitsplatz, int excludeBelId)
        {
            try
            {
                List<int> startedPpsBelIds = EtikettierungData.GetStartedPps(mandant, arbeitsplatz);
                if (!startedPpsBelIds.Any(b => b != excludeBelId)) return;
                // Both stops receive the same id list, so labeling and jobs stay in step.
                EtikettierungData.StopEtikettierungPps(mandant, startedPpsBelIds.Where(b => b != excludeBelId).ToArray());
                VEEtikettenJobData.Stop(mandant, startedPpsBelIds.Where(b => b != excludeBelId).ToArray());
            }
            catch (Exception)
            {
                throw;
            }
        } // Stop
        #endregion

        #region private Methods

        #region Prepare
        /// <summary>
        /// Builds one pending palette per item and writes the created unit number and year back
        /// into the item; the PalettenManager is prepared after each palette, so a failure stops
        /// before later items are handled.
        /// </summary>
        private void CreateVersandeinheitPrepare()
        {
            foreach (var item in this.EtikettierungItems)
            {
                // Manual items skip the quantity checks and always get a palette.
                if (this.EtikettierungBereich != EtikettierungBereich.Manuell)
                {
                    if (item.MengeVE < 0) throw new OfficeLineException("Menge für Versandeinheit ist kleiner 0.");
                    // A zero quantity falls back to the quantity per trade unit; if that is zero
                    // too, the item is skipped without a palette, while a negative quantity aborts
                    // the whole call.
                    if (item.MengeVE == 0) item.MengeVE = item.MengeHandelseinheitenVE;
                    if (item.MengeVE == 0) continue;
                }
                // A null palette is reported with the PalettenManager errors when there are any,
                // otherwise with a generic message.
                var pal = this.GetNewPalette(item) ?? throw new OfficeLineException(this.PalettenManager.Errors.Any() ? this.PalettenManager.Errors.GetDescriptionSummary() : "Fehler beim Erzeugen einer Versandeinheit.");
                PaletteItem newPal = pal;
                this._paletten.Add(newPal);
                // All charges and serial numbers collected so far are passed in, including those
                // generated for earlier items of this call.
                this.PalettenManager.Prepare(ChargenToInsertIfNotExists.Values, SeriennummernToInsertIfNotExists.Values);
                if (!this.PalettenManager.Errors.Any())
                {
                    item.Versandeinheit = newPal.Versandeinheit;
                    item.Belegjahr = newPal.Belegjahr;
                }
                else throw new OfficeLineException(this.PalettenManager.Errors.GetDescriptionSummary());
            }
        } // CreateVersandeinheitPrepare
        #endregion

        #region Execute
        /// <summary>
        /// Writes pending charges and serial numbers on the main device's current connection and
        /// transaction before the pallets are executed, so the pallets find them already stored.
        /// </summary>
        private void CreateVersandeinheitExecute()
        {
            ChargeData.InsertIfNotExists(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.ChargenToInsertIfNotExists.Values);
            SeriennummerData.InsertIfNotExists(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.SeriennummernToInsertIfNotExists.Values);
            // Correction stock postings run before the palette execution itself.
            this.PalettenManager.ExecuteKorrekturLagerbuchungen();
            this.PalettenManager.Execute();
            if (this.PalettenManager.Errors.Any()) throw new OfficeLineException(this.PalettenManager.Errors.GetDescriptionSummary());
        } // CreateVersandeinheitExecute
        /// <summary>
        /// Reads the scan setting once for all pallets of this call from client property 250203929,
        /// with 0 passed as the default.
        /// </summary>
        private void CreateVersandeinheitExecuteBuchung()
        {
            var seInfo = (PalEtikettSofortScannenBuchen)MandantPropertyManager.GetShortValue(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, 250203929, (short)0);
            foreach (var item in this._paletten) this.CreateVersandeinheitExecuteBuchung(item, seInfo);
        } // CreateVersandeinheitExecuteBuchung
        /// <summary>
        /// BestandsBuchung books every pallet; BestandsBuchungAmLetztenProduktionsarbeitsplatz
        /// books only when ArbeitsplatzFertigscannen returns true for the pallet's MaschinenNr; any
        /// other value books nothing.
        /// </summary>
        private void CreateVersandeinheitExecuteBuchung(PaletteItem pal, PalEtikettSofortScannenBuchen scanInstruction)
        {
            // Bestandsbuchung
            if (scanInstruction == PalEtikettSofortScannenBuchen.BestandsBuchung) this.CreateVersandeinheitExecuteBuchung(pal);
            // Falls Bestandsbuchung am letzten Produktionsarbeitsplatz/Maschine.
            if (scanInstruction == PalEtikettSofortScannenBuchen.BestandsBuchungAmLetztenProduktionsarbeitsplatz && ArbeitsplatzData.ArbeitsplatzFertigscannen(this.Mandant, pal.MaschinenNr)) this.CreateVersandeinheitExecuteBuchung(pal);
        } // CreateVersandeinheitExecuteBuchung
        /// <summary>
        /// Books one pallet into stock by handing its unit number and year to a new VerarbeitenPps.
        /// </summary>
        private void CreateVersandeinheitExecuteBuchung(PaletteItem palette)
        {
            // Pps Verarbeitung
            var verarbeitenPps = new VerarbeitenPps(this.Mandant);
            // Only the key is passed, so the processing works with the pallet as stored, not with
            // this in-memory object.
            verarbeitenPps.ProcessPalette(new PaletteKey() { Versandeinheit = palette.Versandeinheit, Belegjahr = palette.Belegjahr });
        } // CreateVersandeinheitExecuteBuchung
        #endregion

        #endregion

        #region Update
        /// <summary>
        /// Persists each item; a Beendet item stops its order's VE label job, and an Aktiv item
        /// creates and saves a job only while EtikettenJobItems is empty, so the first active item
        /// decides the job's content.
        /// </summary>
        private void UpdateItems()
        {
            foreach (var item in this.EtikettierungItems)
            {
                try
                {
                    EtikettierungData.UpdateEtikettierDataPps(this.Mandant, item);
                    if (item.Status == EtikettierungStatus.Beendet) VEEtikettenJobData.Stop(this.Mandant, new[] { item.BelId });
                    else if (item.Status == EtikettierungStatus.Aktiv && !this.EtikettenJobItems.Any())
                    {
                        var newItem = this.GetNewVeEtikettenJobItem(item);
                        this.EtikettenJobItems.Add(newItem);
                        VEEtikettenJobData.Save(this.Mandant, newItem);
                    }
                }
                catch (Exception)
                {
                    // Rethrows unchanged, so the first failing item ends the loop and later items
                    // are not persisted.
                    throw;
                }
            }
        } // UpdateItems
        /// <summary>
        /// Palette Trans + VETablet-Trans ist eigene Trans
        /// </summary>
        private VEEtikettenJobItem GetNewVeEtikettenJobItem(EtikettierungItem etiItem)
        {
            // Fills a VE label job from the item and its article master data, much of it read from
            // user-defined article fields.
            var calculator = new MengenCalculator(etiItem.ArtikelItem);
            var item = new VEEtikettenJobItem()
            {
                Mandant = this.Mandant.Id,
                ProdAuftragNr = etiItem.BelId,
                Belegjahr = DateFunctions.ManJahr,
                Artikelnummer = etiItem.Artikelnummer,
                AuspraegungID = etiItem.AuspraegungId,
                Bezeichnung1 = etiItem.ArtikelItem.Bezeichnung1,
                Bezeichnung2 = etiItem.ArtikelItem.Bezeichnung2,
                StatusBearbeiter = this.Mandant.Benutzer.Name,
                StatusDatum = DateTime.Now,
                Periode = this.Mandant.PeriodenManager.Perioden.Date2Periode(DateTime.Now.Date),
                MaschinenNr = etiItem.Arbeitsplatz,
                ZielLagerplatzID = etiItem.PlatzID,
                Ziellager = LagerData.LagerplatzToLagerkennung(this.Mandant, etiItem.PlatzID),
                IstFreigegeben = true,
                Freigabedatum = DateTime.Now,
                FreigegebenVon = this.Mandant.Benutzer.Name,
                Sollmenge = etiItem.Fertigungmenge,
                SollmengeBasis = calculator.GetMengeBasis(etiItem.Fertigungmenge, ArtikelMengenart.Handelseinheit, false),
                SollmengeArt = (short)ArtikelMengenart.Handelseinheit,
                SollmengeEinheit = etiItem.ArtikelItem.Lagermengeneinheit,
                EANHandelseinheit = ConversionHelper.ToString(etiItem.ArtikelItem.UserDefinedFields["USER_EANHandelseinheit"].Value),
                EANHandelseinheitIndustrie = ConversionHelper.ToString(etiItem.ArtikelItem.UserDefinedFields["USER_EANPalette"].Value),
                EANVerbrauchereinheit = ConversionHelper.ToString(etiItem.ArtikelItem.UserDefinedFields["USER_EANUnterVP"].Value),
                MengeHandelseinheiten = etiItem.MengeHandelseinheitenVE,
                MengeartHandelseinheit = (short)etiItem.MengenArtHandelseinheitenVE,
                MengeHandelseinheitUmrechnung = ConversionHelper.ToDecimal(etiItem.ArtikelItem.UserDefinedFields["USER_UmrechnungHandelseinheit"].Value),
                MEHandelseinheit = ConversionHelper.ToString(etiItem.ArtikelItem.UserDefinedFields["USER_HandelseinheitME"].Value),
                MengeVerbrauchereinheiten = ConversionHelper.ToDecimal(etiItem.ArtikelItem.UserDefinedFields["USER_UmrechnungPaletteVerbraucherVP"].Value),
                MengeartVerbrauchereinheit = ConversionHelper.ToInt16(etiItem.ArtikelItem.UserDefinedFields["USER_MengeartVerbrauchereinheit"].Value),
                MengeVerbrauchereinheitUmrechnung = (float)ConversionHelper.ToDouble(etiItem.ArtikelItem.UserDefinedFields["USER_UmrechnungVerbrauchereinheit"].Value),
                MEVerbrauchereinheit = ConversionHelper.ToString(etiItem.ArtikelItem.UserDefinedFields["USER_VerbraucherEinheitME"].Value),
                MengeVerbrauchereinheitenJeHandelseinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.UserDefinedFields["USER_CUinVKME"].Value),
                AnzahlIEKartonProLage = ConversionHelper.ToInt32(etiItem.ArtikelItem.UserDefinedFields["USER_StckLage"].Value),
                AnzahlLagen = ConversionHelper.ToInt32(etiItem.ArtikelItem.UserDefinedFields["USER_Lagen"].Value),
                Menge = etiItem.MengeHandelseinheitenVE,
                MengeBasis = calculator.GetMengeBasis(etiItem.MengeHandelseinheitenVE, etiItem.MengenArtHandelseinheitenVE, false),
                MengeBasisEinheit = etiItem.ArtikelItem.Basismengeneinheit,
                MengeBasisNKS = etiItem.ArtikelItem.DezimalstellenBasis,
                MengeLagerEinheit = etiItem.ArtikelItem.Lagermengeneinheit,
                MengeLagerNKS = etiItem.ArtikelItem.DezimalstellenLager,
                MengeLagerUmrechnung = etiItem.ArtikelItem.UmrechnungsFaktorLME,
                MengeVKEinheit = etiItem.ArtikelItem.Verkaufsmengeneinheit,
                MengeVKNKS = etiItem.ArtikelItem.DezimalstellenVK,
                MengeVKUmrechnung = etiItem.ArtikelItem.UmrechnungsfaktorVK,
                MengeVPEinheit = etiItem.ArtikelItem.VerpackungseinheitVK,
                MengeVPNKS = etiItem.ArtikelItem.DezimalstellenVK,
                MengeVPUmrechnung = etiItem.ArtikelItem.UmrechnungsfaktorVPVK,
                MengeArt = (short)etiItem.MengenArtHandelseinheitenVE,
                Chargenpflicht = etiItem.ArtikelItem.Chargenpflicht,
                Nachweispflicht = etiItem.ArtikelItem.Nachweispflicht,
                MehrprodZulaessig = ConversionHelper.ToBoolean(etiItem.ArtikelItem.UserDefinedFields["USER_MehrproduktionZulaessig"].Value),
            };
            // Weights per unit come from the article variant matching the item's AuspraegungId,
            // choosing the field by the job's quantity type; a type outside the four cases leaves
            // both weights at 0.
            decimal bruttogewichtJeEinheit = 0, nettogewichtJeEinheit = 0;
            switch ((ArtikelMengenart)item.MengeArt.Value)
            {
                case ArtikelMengenart.BasisEinheit:
                    item.Mengeneinheit = etiItem.ArtikelItem.Basismengeneinheit;
                    nettogewichtJeEinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == etiItem.AuspraegungId).UserDefinedFields["USER_GewichtBasisNetto"].Value);
                    bruttogewichtJeEinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == etiItem.AuspraegungId).UserDefinedFields["USER_GewichtBasisBrutto"].Value);
                    break;
                case ArtikelMengenart.VerkaufsEinheit:
                    item.Mengeneinheit = etiItem.ArtikelItem.Verkaufsmengeneinheit;
                    nettogewichtJeEinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == etiItem.AuspraegungId).UserDefinedFields["USER_GewichtVKNetto"].Value);
                    bruttogewichtJeEinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == etiItem.AuspraegungId).UserDefinedFields["USER_GewichtVKBrutto"].Value);
                    break;
                case ArtikelMengenart.VerpackungsEinheit:
                    item.Mengeneinheit = etiItem.ArtikelItem.VerpackungseinheitVK;
                    nettogewichtJeEinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == etiItem.AuspraegungId).UserDefinedFields["USER_GewichtVPNetto"].Value);
                    bruttogewichtJeEinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == etiItem.AuspraegungId).UserDefinedFields["USER_GewichtVPBrutto"].Value);
                    break;
                case ArtikelMengenart.Handelseinheit:
                    item.Mengeneinheit = etiItem.ArtikelItem.Lagermengeneinheit;
                    nettogewichtJeEinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == etiItem.AuspraegungId).UserDefinedFields["USER_GewichtLMENetto"].Value);
                    bruttogewichtJeEinheit = ConversionHelper.ToDecimal(etiItem.ArtikelItem.Varianten.FirstOrDefault(v => v.AuspraegungID == etiItem.AuspraegungId).UserDefinedFields["USER_GewichtLMEBrutto"].Value);
                    break;
            }
            // Totals are weight per unit times Menge; for example 40 units at 2.5 net give a
            // Nettogewicht of 100.
            item.Nettogewicht = nettogewichtJeEinheit * item.Menge;
            item.Bruttogewicht = bruttogewichtJeEinheit * item.Menge;
            return item;
        } // GetNewVeEtikettenJobItem
        #endregion

        #region PaletteItem
        /// <summary>
        /// Creates a palette for the item through the PalettenManager and keeps the returned
        /// palette and its stored master record in step: storage place, production order or
        /// document data, release status and load carrier are set on both.
        /// </summary>
        private PaletteItem GetNewPalette(EtikettierungItem item)
        {
            PaletteItem _pal = this.PalettenManager.CreatePalette(item.ArtikelItem, item.AuspraegungId, this.GetNewMengePositionItem(item), 0, 0, item.Arbeitsplatz, 0);
            if (!string.IsNullOrWhiteSpace(item.Arbeitsplatz)) _pal.MaschinenNr = item.Arbeitsplatz;            
            // An explicit place on the item wins; otherwise the article's default place is used,
            // which is null when the article is missing.
            _pal.LagerplatzID = item.PlatzID == 0 ? item.ArtikelItem?.PlatzID.GetValueOrDefault() : item.PlatzID; // Zielplatz
            // The master record is fetched by the new unit number and year, so the values set on
            // the palette must be copied to it as well.
            var _neuPal = this.PalettenManager.GetPaletteStamm(_pal.Versandeinheit, _pal.Belegjahr);
            _neuPal.LagerplatzID = _pal.LagerplatzID;
            switch (this.EtikettierungBereich)
            {
                case EtikettierungBereich.Pps:
                    _pal.ProdAuftragNr = item.BelId;
                    _neuPal.ProdAuftragNr = item.BelId;
                    break;
                case EtikettierungBereich.Ek:
                case EtikettierungBereich.Vk:
                    // For Ek/Vk the document fields are copied from the cached document onto both
                    // objects.
                    Beleg abfBeleg = this.GetAbfBeleg(item.BelId);
                    PalettenDataAbf.OverwriteBelegProperties(_pal, abfBeleg);
                    PalettenDataAbf.OverwriteBelegProperties(_neuPal, abfBeleg);
                    break;
                default:
                    break;
            }
            // The release status is set on the master record for the PalettenManager's employee
            // number.
            PaletteDataFunctions.InitFreigabeStatus(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, this.PalettenManager.MitarbeiterNummer, _neuPal);
            this.SetLadungstraeger(_pal, item);
            return _pal;
        } // GetNewPalette
        /// <summary>
        /// Uses the item's load carrier when one is given, otherwise lets it be derived from the
        /// item's BelId, and copies the result to the master record only when a carrier was set.
        /// </summary>
        private void SetLadungstraeger(PaletteItem pal, EtikettierungItem item)
        {
            var newPal = this.PalettenManager.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr);
            if (!string.IsNullOrWhiteSpace(item.Ladungstraeger))
                this.PalettenManager.SetLadungstraeger(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, pal, item.Ladungstraeger);
            else
            {
                PaletteDataFunctions.InitLadungstraegerCyreren(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, item.BelId, pal);  
            }
            if (pal.Ladungstraeger != null) newPal.SetLadungstraeger(pal.Ladungstraeger);
        } // SetLadungstraeger
        #endregion

        #region MengePositionItem
        /// <summary>
        /// Builds the quantity for one palette position: MengeVE converted to base units, the
        /// storage place, at most one charge covering the whole base quantity, and any serial
        /// numbers; an item without an article yields an empty quantity.
        /// </summary>
        private MengePositionItem GetNewMengePositionItem(EtikettierungItem item)
        {
            if (item.ArtikelItem is null) return new MengePositionItem();
            var calculator = new MengenCalculator(item.ArtikelItem);
            var mengeItem = new MengePositionItem()
            {
                MengeBasis = calculator.GetMengeBasis(item.MengeVE, item.MengenArtHandelseinheitenVE, false),
                LagerPlatzId = item.PlatzID == 0 ? item.ArtikelItem.PlatzID ?? item.ArtikelItem.PlatzID ?? 0 : item.PlatzID,
                Chargen = new ChargePositionItemCollection(),
                Seriennummern = new SeriennummerPositionItemCollection()
            };
            var charge = this.GetCharge(item);
            // A blank charge adds no charge line, so articles without charge duty get none.
            if (!string.IsNullOrWhiteSpace(charge)) mengeItem.Chargen.Add(new ChargePositionItem() { Charge = charge, Menge = mengeItem.MengeBasis });
            var seriennummern = this.GetSeriennummern(item);
            seriennummern.ForEach(s => mengeItem.Seriennummern.Add(new SeriennummerPositionItem() { Seriennummer = s }));
            return mengeItem;
        } // GetNewMengePositionItem
        /// <summary>
        /// Returns the item's own charge when set, an empty string when the article has no charge
        /// duty (null counts as 0), and otherwise a generated charge, which is also queued for
        /// insertion.
        /// </summary>
        private string GetCharge(EtikettierungItem item)
        {
            if (!string.IsNullOrWhiteSpace(item.Charge)) return item.Charge;
            if (item.ArtikelItem.Chargenpflicht.GetValueOrDefault() == 0) return string.Empty;
            var chargeItem = new belnetor.RENROZO.Chargen.ChargeItem();
            chargeItem.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), chargeItem.UserDefinedFieldsClassName);
            chargeItem.FaBelId = this.EtikettierungBereich == EtikettierungBereich.Pps ? item.BelId : (int?)null;
            // The already pending charges are passed to the generator, so it can see those
            // generated earlier in the session.
            var generated = ChargeGeneratorsFactory.GetChargeGenerated(this.Mandant, item.ArtikelItem, item.AuspraegungId, item.Charge, chargeItem, this.ChargenToInsertIfNotExists.Values.ToList());
            if (generated is null) return string.Empty;
            // Only new, non-blank charges are queued; a generator result that is already pending
            // is still returned.
            if (!this.ChargenToInsertIfNotExists.ContainsKey(generated.CollectionKey) && !string.IsNullOrWhiteSpace(generated.Charge)) this.ChargenToInsertIfNotExists.Add(generated.CollectionKey, generated);
            return generated.Charge;
        } // GetCharge
        /// <summary>
        /// Returns the item's own serial numbers when it has any; otherwise generates them for
        /// MengeVE, queues the new non-blank ones and returns every non-blank number generated.
        /// </summary>
        private List<string> GetSeriennummern(EtikettierungItem item)
        {
            if (item.Seriennummern.Any()) return item.Seriennummern;
            var seriennummerItem = new belnetor.RENROZO.Seriennummern.SeriennummerItem();
            seriennummerItem.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), seriennummerItem.UserDefinedFieldsClassName);
            // The generator receives the item's own charge, not one generated in GetCharge.
            seriennummerItem.Charge = item.Charge;
            seriennummerItem.FaBelId = this.EtikettierungBereich == EtikettierungBereich.Pps ? item.BelId : (int?)null;
            var allGenerated = SeriennummerGeneratorsFactory.GetSeriennummernGenerated(this.Mandant, item.ArtikelItem, item.AuspraegungId, item.MengeVE, item.Seriennummern, seriennummerItem, this.SeriennummernToInsertIfNotExists.Values.ToList());
            // The pending list is checked before adding, so a number produced twice is inserted
            // only once.
            allGenerated.Where(s => !this.SeriennummernToInsertIfNotExists.ContainsKey(s.CollectionKey) && !string.IsNullOrWhiteSpace(s.Seriennummer)).ToList().ForEach(s => this.SeriennummernToInsertIfNotExists.Add(s.CollectionKey, s));
            return allGenerated.Where(b => !string.IsNullOrWhiteSpace(b.Seriennummer)).Select(b => b.Seriennummer).ToList();
        } // GetSeriennummern
        /// <summary>
        /// Loads the Ek/Vk document once per BelId; a failed load returns null and is not cached,
        /// so the next call tries again.
        /// </summary>
        private Beleg GetAbfBeleg(int belId)
        {
            if (this.AbfBelege.ContainsKey(belId)) return this.AbfBelege[belId];
            // The area value is cast directly to the entry type, so both enums have to keep
            // matching numeric values.
            var beleg = new Beleg(this.Mandant, (Erfassungsart)this.EtikettierungBereich);
            if (!beleg.Load(belId)) return null;
            this.AbfBelege.Add(belId, beleg);
            return beleg;
        } // GetAbfBeleg
        #endregion
    }
}
