/*
 * Processes imported table rows (TableImportItem) into Versandeinheiten, lot and serial number
 * records, and quantity Rückmeldungen for production orders. Prepare loads the rows and builds a
 * PaletteItem or a MengePositionItem for each one. It also collects generated lots and serial
 * numbers per ProdAuftragNr in private dictionaries and then hands them to the shared
 * PalettenManager. Execute writes those lots, serial numbers and pallets in one transaction.
 * Print, ExecuteBuchungVersandeinheiten and ExecuteBuchungMengen only work on the dictionaries
 * filled during Prepare, so Prepare has to run before any of them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Pps;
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
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using ChargeItem = belnetor.RENROZO.Chargen.ChargeItem;
using SeriennummerItem = belnetor.RENROZO.Seriennummern.SeriennummerItem;
using VerarbeitungModusItem = belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport.TableImportVerarbeitungMode;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport
{
    public class TableImportManager
    {
        public Mandant Mandant { get; }
        public string ModeVerarbeitungPps { get; }
        public List<TableImportItem> Items { get; } = new List<TableImportItem>();

        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();

        /// <summary>
        /// Links each row that produced or looked up a pallet to that PaletteItem. Only
        /// InitVersandeinheit fills it; Print and ExecuteBuchungVersandeinheiten pick rows from its
        /// keys by their mode flag.
        /// </summary>
        private readonly Dictionary<TableImportItem, PaletteItem> _paletten = new();
        /// <summary>
        /// Holds one generated lot per production order, keyed by
        /// ProdAuftragNr.GetValueOrDefault(), so rows without an order all share key 0. Later rows
        /// with the same order reuse the lot stored here instead of generating a new one.
        /// </summary>
        private readonly Dictionary<int, ChargeItem> _chargen = new();
        /// <summary>
        /// Holds the generated serial numbers per production order; each row of the same order
        /// appends to the existing list.
        /// </summary>
        private readonly Dictionary<int, List<SeriennummerItem>> _seriennummern = new();

        private readonly PalettenManager PalettenManager;
        /// <summary>
        /// Holds rows with Buchung mode and Versandeinheit -1, which are booked as plain
        /// quantities. Execute skips these rows when setting the imported flag or errors, because
        /// ExecuteBuchungMengen does that for them itself.
        /// </summary>
        private readonly Dictionary<TableImportItem, MengePositionItem> _rueckmeldeMengen = new();

        public TableImportManager(Mandant man, string modeVerarbeitungPps)
        {
            Mandant = man;
            ModeVerarbeitungPps = modeVerarbeitungPps;
            PalettenManager = new PalettenManager(Mandant, new BehaviorConfig(), string.Empty, TrackingEventType.RueckmeldungArtikel);
        }

        /// <summary>
        /// Rows are appended to Items, so calling Prepare a second time would process the rows it
        /// already loaded again.
        /// </summary>
        public void Prepare()
        {
            try
            {
                Items.AddRange(TableImportData.Get(Mandant));
                if (!Items.Any()) return;
                foreach (var i in Items)
                {
                    // Resets each row to the clearing status with no error before it is built, so
                    // a row only ends up with an error from this run.
                    i.Status = MengeVerbucht.Clearing;
                    i.Fehler = null;
                    // A failing row is caught here, so the remaining rows are still built; its
                    // error text is written to the table at once and also collected in Errors.
                    try
                    {
                        InitVersandeinheit(i);
                    }
                    catch (Exception ex)
                    {
                        i.Fehler = ex.Message;
                        TableImportData.UpdateFehler(Mandant, i);
                        Errors.AppendException(ex);
                    }
                }

                // Runs only after every row has been built, so the PalettenManager receives all
                // lots and serial numbers collected across the rows.
                PalettenManager.Prepare(_chargen.Values, _seriennummern.Values.SelectMany(b => b));
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        public void Execute()
        {
            if (!Items.Any()) return;
            // The flag is cleared only after the commit succeeds, so the finally block rolls back
            // on any exception, including one thrown by the commit itself.
            bool error = true;
            try
            {
                Mandant.MainDevice.GenericConnection.BeginTransaction();
                // Lots and serial numbers go through InsertIfNotExists, so a lot shared by several
                // rows of the same order is written once.
                ChargeData.InsertIfNotExists(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), _chargen.Values);
                SeriennummerData.InsertIfNotExists(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), _seriennummern.Values.SelectMany(b => b));
                // The stock corrections run before the pallets are executed, inside the same
                // transaction.
                PalettenManager.ExecuteKorrekturLagerbuchungen();
                PalettenManager.Execute();
                // Only rows that have no error and are not quantity Rückmeldungen get the imported
                // flag, and this happens inside the transaction, so a rollback undoes it.
                foreach (TableImportItem i in Items.Where(i => string.IsNullOrWhiteSpace(i.Fehler) && !_rueckmeldeMengen.ContainsKey(i)))
                    TableImportData.UpdateImportiertKennzeichen(Mandant, i);
                Mandant.MainDevice.GenericConnection.CommitTransaction();
                error = false;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
            finally
            {
                if (error)
                    Mandant.MainDevice.GenericConnection.RollbackTransaction();
                // Runs after the commit or rollback, so rows that failed during Prepare still get
                // their error text written whatever the transaction's outcome.
                foreach (TableImportItem i in Items.Where(i => !string.IsNullOrWhiteSpace(i.Fehler) && !_rueckmeldeMengen.ContainsKey(i)))
                    TableImportData.UpdateFehler(Mandant, i);
            }
        }

        public void Print()
        {
            try
            {
                PalettenPrintManager man = new PalettenPrintManager();
                // Each row with the Print flag adds its own pallet. A non-blank Drucker becomes a
                // one-entry printer config; a blank one passes null instead.
                foreach (var i in _paletten.Keys.Where(b => (b.VerarbeitungModus & VerarbeitungModusItem.Print) == VerarbeitungModusItem.Print))
                    man.AddPaletten(Mandant, new List<PaletteItem>(1) { _paletten[i] }, true, string.IsNullOrWhiteSpace(i.Drucker) ? null : new List<DruckConfig>(1) { new DruckConfig { Printer = i.Drucker } });
                man.Execute(Mandant, Mandant.Benutzer.Name);
                man.Print(Mandant, false);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
            }
        }

        public void ExecuteBuchungVersandeinheiten()
        {
            foreach (var i in _paletten.Keys.Where(b => (b.VerarbeitungModus & VerarbeitungModusItem.Buchung) == VerarbeitungModusItem.Buchung))
            {
                PaletteItem pal = _paletten[i];
                // Pallets already in stock are not booked again.
                if (pal.IstInBestand) continue;
                // The mode is chosen as follows: an Amount type gives 1 and a ChargeOrSerialNr
                // type gives 3. Otherwise a non-blank ModeVerarbeitungPps decides, where "FM" in
                // any case gives 1 and any other text gives 2. With a blank setting the mode stays
                // 0. Example: a row of neither type with the setting "fm" is processed with mode
                // 1.
                int modeVerarbeitung = 0;
                if (i.RueckmeldungTyp == RueckmeldeApi.ProductReTypes.Amount) modeVerarbeitung = 1;
                if (i.RueckmeldungTyp == RueckmeldeApi.ProductReTypes.ChargeOrSerialNr) modeVerarbeitung = 3;
                if (modeVerarbeitung == 0 && !string.IsNullOrWhiteSpace(ModeVerarbeitungPps))
                    modeVerarbeitung = ModeVerarbeitungPps.ToUpper() == "FM" ? 1 : 2;
                // No exception is caught in this loop, so one failing pallet stops the booking of
                // the remaining ones.
                VerarbeitenPps man = new VerarbeitenPps(Mandant) { ModeVerarbeitung = (short)modeVerarbeitung };
                man.ProcessPalette(new PaletteKey { Versandeinheit = pal.Versandeinheit, Belegjahr = pal.Belegjahr });
            }
        }

        public void ExecuteBuchungMengen()
        {
            if (!_rueckmeldeMengen.Any()) return;
            FaBelegManager m = new FaBelegManager();
            foreach (var item in _rueckmeldeMengen.Keys)
            {
                // Each quantity row is booked on its own. Its error text is written back in
                // finally, whether the booking succeeded or not.
                try
                {
                    MengePositionItem menge = _rueckmeldeMengen[item];
                    Beleg faBel = m.GetFaBeleg(Mandant, item.ProdAuftragNr.GetValueOrDefault()) ?? throw new OfficeLineException(25020, $"Fertigungsauftrag {item.ProdAuftragNr.GetValueOrDefault()} kann nicht geladen werden.");
                    // The production order is reactivated if needed before the Rückmeldung is
                    // created for it. BeendenReactivated after the loop runs once for all orders
                    // reactivated this way.
                    m.ReactivateIfRequired(Mandant, faBel, false);
                    // The variant is looked up by AuspraegungId among the article's Varianten; if
                    // none matches, Find passes null.
                    Rueckmeldung rueck = RueckmeldungProvider.CreateRueckmeldung(Mandant, faBel, item.RueckmeldungTyp, item.ArtikelItem, item.ArtikelItem.Varianten.Find(b => b.AuspraegungID == item.AuspraegungId.GetValueOrDefault()), menge) ?? throw new OfficeLineException(25020, "Rückmeldung kann nicht erzeugt werden.");
                    if (!rueck.Save(false, true, false)) throw new OfficeLineException(25020, rueck.Errors.GetDescriptionSummary());
                    // A save that returns true but still reports errors counts as imported, and
                    // the error text is kept on the row as well.
                    if (rueck.Errors.Any()) item.Fehler = rueck.Errors.GetDescriptionSummary();
                    TableImportData.UpdateImportiertKennzeichen(Mandant, item);
                }
                catch (Exception e)
                {
                    TraceLog.LogException(e);
                    item.Fehler = e.Message;
                }
                finally
                {
                    TableImportData.UpdateFehler(Mandant, item);
                }
            }

            m.BeendenReactivated(Mandant);
        }

        private void InitVersandeinheit(TableImportItem item)
        {
            PaletteItem pal = null;
            // The mode flags are checked in the order Palette, Buchung, Print, so only the first
            // flag that is set decides what happens with the row.
            if ((item.VerarbeitungModus & VerarbeitungModusItem.Palette) == VerarbeitungModusItem.Palette)
            {
                // The production order is checked before any pallet is created, so a missing order
                // fails the row without producing a pallet.
                ValidateFaBeleg(item.ProdAuftragNr.GetValueOrDefault());
                pal = CreateVersandeinheit(item);
                if (pal == null) throw new OfficeLineException("Versandeinheit kann nicht generiert werden.");
                // The new number is written back to the row so that the later table updates can
                // store it.
                item.Versandeinheit = pal.Versandeinheit;
                if (pal.Positionen.SelectMany(b => b.Chargen).Any())
                {
                    List<PalettePosChargeItem> chargen = pal.Positionen.SelectMany(b => b.Chargen).ToList();
                    // The row takes the first lot of the new pallet, and its Verfallsdatum is then
                    // taken from the matching collected lot, compared case-insensitively.
                    if (chargen.Any()) item.Charge = chargen[0].Charge;
                    ChargeItem charge = _chargen.Values.FirstOrDefault(b => b.Charge.ToLower() == item.Charge.ToLower());
                    if (charge != null && !string.IsNullOrWhiteSpace(charge.Charge)) item.Verfallsdatum = charge.Verfallsdatum;
                }
            }
            else if ((item.VerarbeitungModus & VerarbeitungModusItem.Buchung) == VerarbeitungModusItem.Buchung)
            {
                // Versandeinheit -1 marks a quantity-only Rückmeldung. It creates no lots or
                // serial numbers, so the row's own Charge and Seriennummern are used, and no
                // pallet is stored.
                if (item.Versandeinheit == -1)  // Mengenrückmeldung
                {
                    MengePositionItem menge = GetNewMengePositionItem(item, false, false);
                    if (menge != null) _rueckmeldeMengen.Add(item, menge);
                    return;
                }

                pal = GetPalette(item);
            }
            else if ((item.VerarbeitungModus & VerarbeitungModusItem.Print) == VerarbeitungModusItem.Print)
            {
                pal = GetPalette(item);
            }

            if (pal != null) _paletten.Add(item, pal);
        }

        private void ValidateFaBeleg(int belId)
        {
            // A row without a production order (0) skips this check.
            if (belId == 0) return;
            var prodItem = FertigungsAuftragProvider.GetFaBelegItem(Mandant, belId);
            if (prodItem == null) throw new OfficeLineException($"Fertigungsauftrag {belId} konnte nicht geladen werden.");
        }

        private PaletteItem CreateVersandeinheit(TableImportItem item)
        {
            if ((item.VerarbeitungModus & VerarbeitungModusItem.Palette) != VerarbeitungModusItem.Palette) return null;
            // A null or zero Menge is rejected as well, because GetValueOrDefault turns null into
            // 0.
            if (item.Menge.GetValueOrDefault() <= 0) throw new OfficeLineException("Menge für Versandeinheit ist kleiner gleich 0.");
            // The error message uses the PalettenManager's collected errors when there are any,
            // and falls back to a generic message naming the order.
            PaletteItem pal = GetNewPalette(item) ?? throw new OfficeLineException(PalettenManager.Errors.Any() ? PalettenManager.Errors.GetDescriptionSummary() : $"Fehler beim Erzeugen einer Versandeinheit für Fertigungsauftrag {item.ProdAuftragNr.GetValueOrDefault()}");
            return pal;
        }

        private PaletteItem GetNewPalette(TableImportItem item)
        {
            if (item.ArtikelItem == null) throw new OfficeLineException("Artikeldatensatz konnte nicht ermittelt werden.");
            // The quantity passed here is built with lot and serial number generation switched on,
            // which fills _chargen and _seriennummern as a side effect.
            PaletteItem newPal = PalettenManager.CreatePalette(item.ArtikelItem, item.AuspraegungId.GetValueOrDefault(), GetNewMengePositionItem(item, true, true), 0, 0, item.MaschinenNr);
            if (item.ErstelltAm.IsValidDateTime()) newPal.Herstellungsdatum = item.ErstelltAm;
            // The row's PlatzId wins when it is non-zero; otherwise the article's PlatzID is used.
            // Example: PlatzId null gives 0, so the article's place is taken.
            newPal.LagerplatzID = item.PlatzId.GetValueOrDefault() != 0 ? item.PlatzId.GetValueOrDefault() : item.ArtikelItem.PlatzID.GetValueOrDefault();
            newPal.ProdAuftragNr = item.ProdAuftragNr.GetValueOrDefault();
            // The master record of the new pallet is loaded and given the same Herstellungsdatum
            // and order. The Freigabe status and the Ladungstraeger are set on it, while newPal is
            // what gets returned.
            PaletteItem pal = PalettenManager.GetPaletteStamm(newPal.Versandeinheit, newPal.Belegjahr);
            pal.Herstellungsdatum = newPal.Herstellungsdatum;
            pal.ProdAuftragNr = item.ProdAuftragNr.GetValueOrDefault();
            List<belnetor.Shared.Data.ChargeItem> chargen = _chargen.Values.Select(b => (belnetor.Shared.Data.ChargeItem)b).ToList();
            List<belnetor.Shared.Data.SeriennummerItem> snr = _seriennummern.Values.SelectMany(b => b).ToList<belnetor.Shared.Data.SeriennummerItem>();
            // The Freigabe status is based on every lot and serial number collected so far, not
            // only on this row's.
            PaletteDataFunctions.InitFreigabeStatus(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, PalettenManager.MitarbeiterNummer, pal, chargen, snr);
            PaletteDataFunctions.InitLadungstraegerCyreren(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, item.ProdAuftragNr.GetValueOrDefault(), newPal);
            if (newPal.Ladungstraeger != null) pal.SetLadungstraeger(newPal.Ladungstraeger);
            return newPal;
        }

        private PaletteItem GetPalette(TableImportItem item)
        {
            if (item.Versandeinheit.GetValueOrDefault() == 0) throw new OfficeLineException("Keine Versandeinheit angegeben.");
            PaletteItem pal = PalettenManager.GetPalette(item.Versandeinheit.GetValueOrDefault());
            if (pal == null) throw new OfficeLineException($"Versandeinheit {item.Versandeinheit.GetValueOrDefault()} nicht in Datenbank vorhanden.");
            // A Versandeinheit that an earlier row already claimed makes this row fail, while the
            // earlier row keeps it.
            if (_paletten.Values.Any(b => b.Versandeinheit == pal.Versandeinheit)) throw new OfficeLineException($"Versandeinheit bereits {pal.Versandeinheit} mehrfach in Tabelle vorhanden.");
            return pal;
        }

        private MengePositionItem GetNewMengePositionItem(TableImportItem item, bool createCharge, bool createSeriennummer)
        {
            if (item.ArtikelItem == null) throw new OfficeLineException("Artikeldatensatz konnte nicht ermittelt werden.");
            MengenCalculator calc = new MengenCalculator(item.ArtikelItem);
            MengePositionItem menge = new MengePositionItem
            {
                Artikelnummer = item.Artikelnummer,
                AuspraegungID = item.AuspraegungId.GetValueOrDefault(),
                MengeBasis = calc.GetMengeBasis(item.Menge.GetValueOrDefault(), item.GetMengenart(), false),
                LagerPlatzId = item.PlatzId.GetValueOrDefault() == 0 ? item.ArtikelItem.PlatzID.GetValueOrDefault() : item.PlatzId.GetValueOrDefault(),
                Chargen = new ChargePositionItemCollection(),
                Seriennummern = new SeriennummerPositionItemCollection()
            };
            string charge = GetCharge(item, createCharge);
            // A single lot position carries the full base quantity.
            if (!string.IsNullOrWhiteSpace(charge)) menge.Chargen.Add(new ChargePositionItem { Charge = charge, Menge = menge.MengeBasis });
            List<string> seriennummern = GetSeriennummern(item, createSeriennummer);
            if (seriennummern.Any()) menge.Seriennummern.AddRange(seriennummern.Select(b => new SeriennummerPositionItem { Seriennummer = b }));
            return menge;
        }

        private string GetCharge(TableImportItem item, bool createCharge)
        {
            // Without generation the row's Charge is returned as it stands, and it may be null or
            // empty.
            if (!createCharge) return item.Charge;
            if (item.ArtikelItem == null) throw new OfficeLineException("Artikeldatensatz konnte nicht ermittelt werden.");
            // Articles without Chargenpflicht get no lot.
            if (item.ArtikelItem.Chargenpflicht.GetValueOrDefault() == 0) return string.Empty;
            // Example: two rows for order 4711 both get the lot generated for the first row.
            if (_chargen.ContainsKey(item.ProdAuftragNr.GetValueOrDefault())) return _chargen[item.ProdAuftragNr.GetValueOrDefault()].Charge;
            ChargeItem newCharge = new ChargeItem();
            newCharge.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), newCharge.UserDefinedFieldsClassName);
            newCharge.MaschinenNr = item.MaschinenNr;
            newCharge.FaBelId = item.ProdAuftragNr;
            newCharge.ErstelltDatum = item.ErstelltAm.Date;
            newCharge.Verfallsdatum = item.Verfallsdatum;
            ChargeItem charge = ChargeGeneratorsFactory.GetChargeGenerated(Mandant, item.ArtikelItem, item.AuspraegungId.GetValueOrDefault(), item.Charge, newCharge, new List<belnetor.Shared.Data.ChargeItem>());
            // When the generator returns nothing, nothing is cached, so the next row of the same
            // order tries to generate again.
            if (charge == null) return string.Empty;
            _chargen.Add(item.ProdAuftragNr.GetValueOrDefault(), charge);
            return charge.Charge;
        }

        private List<string> GetSeriennummern(TableImportItem item, bool createSeriennummer)
        {
            if (!createSeriennummer) return item.Seriennummern;
            SeriennummerItem newSnr = new SeriennummerItem();
            newSnr.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), newSnr.UserDefinedFieldsClassName);
            // Uses the row's Charge as it stands at this point; a lot generated by GetCharge is
            // only copied to item.Charge later, in InitVersandeinheit.
            newSnr.Charge = item.Charge;
            newSnr.MaschinenNr = item.MaschinenNr;
            newSnr.FaBelId = item.ProdAuftragNr;
            newSnr.ErstelltDatum = item.ErstelltAm.Date;
            newSnr.Verfallsdatum = item.Verfallsdatum;
            // Generation takes the row's Menge and its existing Seriennummern; the result is
            // stored per production order.
            List<SeriennummerItem> snrs = SeriennummerGeneratorsFactory.GetSeriennummernGenerated(Mandant, item.ArtikelItem, item.AuspraegungId.GetValueOrDefault(), item.Menge, item.Seriennummern, newSnr, new List<belnetor.Shared.Data.SeriennummerItem>());
            if (!_seriennummern.ContainsKey(item.ProdAuftragNr.GetValueOrDefault())) _seriennummern.Add(item.ProdAuftragNr.GetValueOrDefault(), new List<SeriennummerItem>());
            _seriennummern[item.ProdAuftragNr.GetValueOrDefault()].AddRange(snrs);
            // The generated numbers are joined with ";" into Seriennummer, and item.Seriennummern
            // is read only after that assignment.
            item.Seriennummer = string.Join(";", snrs.Select(b => b.Seriennummer));
            return item.Seriennummern;
        }
    }
}
