/*
 * Serves the entry screens for Charge analyses, Artikel analysis features, Ressourcen positions
 * and FaBeleg positions, plus single AnalysenMerkmal records, all against one Mandant. UI-event
 * methods (Insert, Add, AnalysenWertChanged, UnterElementeAnzeigen and the Bewertung/Wiederholung
 * Delete methods) turn the incoming data container into entities with FromDataContainer, change
 * rows or selection flags in memory, rebuild a fresh container with ToDataContainer and report the
 * active row's $uuid through a ref string. The Update methods compare the edited rows with what
 * the data layer currently holds, delete rows that vanished or carry IsDeleted, save changed and
 * new rows, and write generated IDs back into the container. Row state travels in each entity's
 * Bag as IsDirty, IsDeleted, IsSelected and $uuid entries. Caught failures are traced and
 * collected in Errors; Update methods then return false, all other public methods rethrow, and
 * successful Updates append counts to InfoMessageList.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;

using AnalyseMerkmalData = belnetor.RENROZO.Chargen.AnalyseMerkmalData;
using ChargeAnalyseData = belnetor.RENROZO.Chargen.ChargeAnalyseData;
using ReflectionHelper = belnetor.Shared.Tools.ReflectionHelper;
using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper
{
    /// <summary>
    /// Holds one Mandant and ApplicationContext for its whole lifetime; every data-layer call below
    /// uses that Mandant. Errors and info messages collect on the instance across calls, so one
    /// instance gathers the outcome of a sequence of UI events and saves.
    /// </summary>
    public class ErfassungsManager : IDisposable
    {
        private Mandant _mandant;
        /// <summary>
        /// Receives every exception and validation error caught by the methods below; callers read
        /// it through Errors to learn why an Update returned false or why an Add method handed back
        /// the unchanged container.
        /// </summary>
        private ApplicationStateInfo _errors;
        /// <summary>
        /// Gets the gelöscht and gespeichert lines from each successful Update call; this class
        /// never clears it, so repeated Updates on one instance keep adding lines that
        /// GetInfoMessageSummary then combines.
        /// </summary>
        private IList<string> _infoMessageList;
        /// <summary>
        /// Lets Dispose(bool) run its release step only once; later calls find it true and do
        /// nothing.
        /// </summary>
        private bool _disposedValue;

        /// <summary>
        /// Both arguments are mandatory: a null throws ArgumentNullException, so a constructed
        /// instance starts with a non-null Mandant, context, error holder and message list.
        /// </summary>
        public ErfassungsManager(Mandant man, ApplicationContext appContext)
        {
            _mandant =   man     ?? throw new ArgumentNullException(nameof(man));
            AppContext = appContext ?? throw new ArgumentNullException(nameof(appContext));
            _errors = new ApplicationStateInfo();
            _infoMessageList = new List<string>();
        }

        public ApplicationContext AppContext { get; }
		/// <summary>
		/// Recreates an empty ApplicationStateInfo when _errors is null, which happens after
		/// Dispose; the catch blocks write through this property, so recording an error never meets
		/// a null holder.
		/// </summary>
		public ApplicationStateInfo Errors { get => _errors ?? (_errors = new ApplicationStateInfo()); }
		public Mandant              Mandant { get => _mandant; }
		public IList<string>        InfoMessageList { get => _infoMessageList; }
        /// <summary>
        /// Passes the live list to ErfassungsHelper, so the summary reflects every message added on
        /// this instance so far.
        /// </summary>
        public string               GetInfoMessageSummary() { return ErfassungsHelper.GetInfoMessageSummary(_infoMessageList); }

        /// <summary>
        /// Each Get method delegates to ErfassungsHelper with the bound Mandant; on failure the
        /// exception is traced, appended to Errors and rethrown with throw; so the caller still
        /// sees the original stack trace. The whole-list Delete methods reuse these getters to
        /// re-read state after deleting.
        /// </summary>
        public ChargenAnalysenMainChargeItem GetChargenAnalysenMainChargeItem(string artikelnummer, string charge, int auspraegungId)
        {
            try
            {
                return ErfassungsHelper.GetChargenAnalysenMainChargeItem(_mandant, artikelnummer, charge, auspraegungId);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

        /// <summary>
        /// Makes the same helper call as GetAnalysenMerkmaleItem further down; the Add methods use
        /// that one to check that a chosen MerkmalID exists.
        /// </summary>
        public belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem GetAnalysenMerkmalItem(int merkmalId)
        {
            try
            {
                return ErfassungsHelper.GetAnalysenMerkmalItem(_mandant, merkmalId);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

        public ArtikelAnalysenMerkmaleMainArtikelItem GetArtikelAnalysenMerkmaleMainArtikelItem(string artikelnummer, int auspraegungId)
        {
            try
            {
                return ErfassungsHelper.GetArtikelAnalysenMerkmaleMainArtikelItem(_mandant, artikelnummer, auspraegungId);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

        public AnalysenMerkmaleMainRessourcenPosItem GetAnalysenMerkmaleMainRessourceItem(int belPosId)
        {
            try
            {
                return ErfassungsHelper.GetAnalysenMerkmaleMainRessourceItem(_mandant, belPosId);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

        public AnalysenMerkmaleMainFaBelegPositionItem GetAnalysenMerkmaleMainFaBelegPositionItem(int belId, int belPosId)
        {
            try
            {
                return ErfassungsHelper.GetAnalysenMerkmaleMainFaBelegPositionItem(_mandant, belId, belPosId);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

        /// <summary>
        /// The deep flag is handed to the helper unchanged; InitializeChargenAnalysenMerkmal calls
        /// the helper directly with false.
        /// </summary>
        public ArtikelAnalysenMerkmaleItem GetArtikelAnalysenMerkmaleItem(string artikelnummer, int auspraegungId, int merkmalId, bool deep)
        {
            try
            {
                return ErfassungsHelper.GetArtikelAnalysenMerkmaleItem(_mandant, artikelnummer, auspraegungId, merkmalId, deep);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

        /// <summary>
        /// Looks up one AnalysenMerkmal by ID. The Add methods treat a null result, or one whose
        /// MerkmalID differs from the requested ID, as an unknown feature and report it through
        /// Errors instead of throwing.
        /// </summary>
        public belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.AnalysenMerkmaleItem GetAnalysenMerkmaleItem(int merkmalId)
        {
            try
            {
                return ErfassungsHelper.GetAnalysenMerkmalItem(_mandant, merkmalId);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

        /// <summary>
        /// Saves a single AnalysenMerkmal record from its container. The Bag decides the path:
        /// without IsDirty nothing happens, with IsDeleted set the ID is deleted, otherwise the
        /// record is compared with the stored version and inserted or updated when it differs.
        /// Returns false instead of throwing, with the cause in Errors.
        /// </summary>
        public bool UpdateAnalysenMerkmal(AnalysenMerkmaleDataContainer dc)
        {
            int countSaved = 0;
            int countDeleted = 0;

            try
            {
                // DataContainer->Entity
                var item = dc.FromDataContainer(_mandant);
                // A container whose entity carries no IsDirty entry counts as unchanged; returning
                // true here touches no data and adds no info message.
                if (!item.Bag.ExistParameter("IsDirty"))
                {
                    return true;
                }

                IList<int> deletedMerkmalIds = new List<int>();
                // currentState holds the record when it is kept, changedState the record when it
                // must be written; both stay null for a deleted record, so a delete never also
                // saves.
                Chargen.Entities.AnalysenMerkmaleItem currentState = null;
                Chargen.Entities.AnalysenMerkmaleItem changedState = null;

                // Aktuell hinzugefügtes oder geändertes merkmal
                if (!item.Bag.ExistParameter("IsDeleted") ||
                    (item.Bag.ExistParameter("IsDeleted") && !ConversionHelper.ToBoolean(item.Bag.ShortValues["IsDeleted"])))
                {
                    currentState = item;
                }

                // Aktuell gelöschtes merkmal
                if (item.Bag.ExistParameter("IsDeleted") &&
                    ConversionHelper.ToBoolean(item.Bag.ShortValues["IsDeleted"]))
                {
                    // The ID goes into a list instead of being deleted directly, so the zero
                    // filter and Distinct below apply: a record with MerkmalID 0 flagged deleted
                    // causes no database call.
                    deletedMerkmalIds.Add(item.MerkmalID);
                }

                // DB-State
                var dbState = item.MerkmalID  != 0 ?
                    Data.AnalysenMerkmaleData.Get(_mandant, item.MerkmalID) : null;

                // DB-State mit aktuellem state vergleichen, und gelöschte oder geänderte datensätze bestimmen
                if (currentState != null && dbState != null)
				{
                    // Wenn die IDs wechseln, dann müssen wir das alte item löschen
                    if (currentState.MerkmalID != 0 && currentState.MerkmalID  != dbState.MerkmalID )
                        deletedMerkmalIds.Add(dbState.MerkmalID );

                    // Prüfen ob es sich um eine reine Änderung handelt
                    if (currentState.MerkmalID != 0 && currentState.MerkmalID  == dbState.MerkmalID )
                    {
                        if (!currentState.Equals(dbState, true, true, true))
                        {
                            changedState = currentState;
                        }
                    }
                }
                else if (currentState != null && dbState == null)
                {
                    // No stored record exists, either because MerkmalID is 0 or because the lookup
                    // returned nothing, so the whole record is written as new or re-created.
                    changedState = currentState;
                }

                // IDs löschen
                if (deletedMerkmalIds.Any(p => p != 0))
				{
					// Zero IDs are skipped and duplicates collapsed; each delete uses the
					// connection and transaction from the Mandant's MainDevice and raises
					// countDeleted by one.
					deletedMerkmalIds.Where(p => p != 0).Distinct().ForEach((id) =>
					{
						AnalyseMerkmalData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, id);
						countDeleted++;
                    });
				}

                // Bezeichnung prüfung
                if (changedState != null &&
                    string.IsNullOrEmpty(changedState.Bezeichnung))
                {
                    // The check runs after the deletes, so when it fails those delete calls have
                    // already been made; the exception is caught below and turns into a false
                    // return with the message in Errors.
                    throw new ApplicationException("Bezeichnung ist leer.");
                }

                // Änderungen/Neu Anlagen Speichern
                if (changedState != null)
				{
                    var state = changedState;
                    belnetor.RENROZO.Chargen.AnalyseMerkmalItem item1;
                    // A record with MerkmalID 0 is converted from the entity; an existing one is
                    // first loaded from the data layer and then overwritten with the edited values
                    // by CopyValues, so the upsert starts from the stored record.
                    if (state.MerkmalID == 0)
                    {
                        item1 = state.ToAnalysenMerkmaleItem();
                    }
                    else
					{
                        item1 = AnalyseMerkmalData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, state.MerkmalID);
						Chargen.Entities.AnalysenMerkmaleItem.CopyValues(state, item1);
					}

                    // For a new record, the generated MerkmalID is read back from item1 right
                    // after this upsert.
                    AnalyseMerkmalData.Upsert(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), item1);

					if (state.MerkmalID == 0)
					{
                        // Writing the new MerkmalID into the entity and into the incoming
                        // container means a later save of the same container finds the stored
                        // record and takes the update path instead of inserting again.
                        state.MerkmalID = item1.MerkmalID;
                        dc.Fill("MerkmalID", state.MerkmalID);                   
                    }

					countSaved++;
				}

				// Informationen
				if (countDeleted > 0) InfoMessageList.Add($"{countDeleted} Analysen gelöscht.");
				// The saved line is also written when nothing was saved and nothing deleted.
				// Example: 1 delete and 0 saves gives only 1 Analysen gelöscht.; 0 and 0 gives 0
				// Analysen gespeichert.; 1 and 1 gives both lines.
				if (countSaved > 0 || countDeleted == 0) InfoMessageList.Add($"{countSaved} Analysen gespeichert.");

				return true;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                // Any failure, including the empty Bezeichnung check, ends here; counts reached
                // before the failure produce no info message.
                return false;
            }
        }

		/// <summary>
		/// Synchronises the Analysen rows of one Charge (Artikelnummer, AuspraegungID, Charge) with
		/// the stored rows, keyed by AnalysenId. Rows flagged IsDeleted and stored rows no longer
		/// present are deleted; kept rows that differ and rows without a stored match are saved
		/// with user, timestamp and a computed Bewertung. New rows get their generated AnalysenID
		/// and Bewertung written back into the container row with the same $uuid.
		/// </summary>
		public bool UpdateChargenAnalysenMain(ChargenAnalysenMainChargeDataContainer dc)
		{
            int countSaved = 0;
            int countDeleted = 0;

			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);
				if (!item.Bag.ExistParameter("IsDirty"))
				{
					return true;
				}

				
				// Three working sets: IDs to delete, rows the user kept, and the subset of kept
				// rows that must be written.
				IList<int> deletedMerkmalIds = new List<int>();
				IList<ChargenAnalysenItem> currentMerkmale = new List<ChargenAnalysenItem>();
				IList<ChargenAnalysenItem> changedMerkmale = new List<ChargenAnalysenItem>();

				// Aktuell hinzugefügte oder geänderte Zeilen
				item.Analysen.Where(p => !p.Bag.ExistParameter("IsDeleted") ||
					(p.Bag.ExistParameter("IsDeleted") && !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])))
                    .ForEach((m) =>
					{
                        // A row counts as kept when it has no IsDeleted entry or that entry
                        // converts to false.
                        currentMerkmale.Add(m);
					});

				// Aktuell gelöschte Zeilen
				item.Analysen.Where(p => p.Bag.ExistParameter("IsDeleted") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])).ForEach((m) =>
					{
                        deletedMerkmalIds.Add(m.AnalysenId);
					});

				// DB-Zustand
				
				var listDbState = ErfassungsHelper.ReadChargenAnalysen(_mandant, item.Artikelnummer, item.AuspraegungID, item.Charge);

				// DB-State mit aktuellen Items abgleichen, gelöschte Items bestimmen
				if (currentMerkmale.Count > 0 || listDbState.Count > 0)
				{
                    // A stored row whose AnalysenId matches no kept row is deleted; rows flagged
                    // IsDeleted were left out of currentMerkmale, so their IDs can be added twice,
                    // which Distinct removes later. Example: stored 5 and 7, kept 5 plus a new row
                    // with 0: 7 is added here, 5 is compared below and the 0 row is appended as
                    // new.
                    listDbState.ForEach((mDb) =>
					{
						// Gelöschte
						if (currentMerkmale.All((m) => m.AnalysenId != mDb.AnalysenId))
							deletedMerkmalIds.Add(mDb.AnalysenId);

                    });
                    // Kept rows sharing an AnalysenId with a stored row are scheduled only when
                    // Equals reports a difference, so unchanged rows are neither rewritten nor
                    // counted.
                    listDbState.ForEach((mDb) =>
					{
						// Geänderte
						var currentsV = currentMerkmale.Where((m) => m.AnalysenId == mDb.AnalysenId).ToList();
						currentsV.ForEach((m) =>
						{
							if (!m.Equals(mDb, true, true, true))
								changedMerkmale.Add(m);
						});
                    });
					// Neue Artikel anhängen
					changedMerkmale.AddRange(currentMerkmale.Where((m) => !listDbState.Any((mDb) => mDb.AnalysenId == m.AnalysenId)));
                }

				// IDs löschen
				if (deletedMerkmalIds.Any(p => p != 0))
				{
					// Deletion runs before the saves; each distinct non-zero AnalysenId is deleted
					// once through ChargeAnalyseData on the Mandant's connection and transaction.
					deletedMerkmalIds.Where(p => p != 0).Distinct().ForEach((id) =>
					{
						ChargeAnalyseData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, id);
						countDeleted++;
                    });
				}

                // Änderungen/Neu Anlagen Speichern
                changedMerkmale.Remove(p => p.MerkmalID == 0 ); // static class item darf nicht mehr gespeichert werden
				// Each scheduled row is stamped, converted into a ChargeAnalyseItem and upserted;
				// the lambda parameter item here is the row, not the Charge header.
				changedMerkmale.ForEach((item) =>
				{
					item.StatusBearbeiter = AppContext.CurrentUser;
					item.StatusDatum = DateTime.Now;
					// Runs the same FillValues(false) call as AnalysenWertChangedChargeAnalysen
					// before the properties are copied, so the saved values match what that event
					// shows.
					item.FillValues(false);
					belnetor.RENROZO.Chargen.ChargeAnalyseItem item1;
					if (item.AnalysenId == 0)
					{
						// For a new row the creation date and creator come from the status stamp
						// just set, so Datum equals StatusDatum on insert.
						item.Datum = item.StatusDatum;
						item.Bearbeiter = item.StatusBearbeiter;
						item1 = new();
						// The reflection copy runs first; Bezeichnung, AuspraegungID
						// (AuspraegungId on the row) and MerkmalGruppe are then set explicitly,
						// overriding whatever the copy put there.
						ReflectionHelper.CopyProperties(item, item1);
						// A blank Bezeichnung on the row falls back to the feature's Bezeichnung;
						// with no AnalysenMerkmal attached the null-conditional yields null.
						item1.Bezeichnung = !string.IsNullOrWhiteSpace(item.Bezeichnung) ? item.Bezeichnung : item.AnalysenMerkmal?.Bezeichnung;
						item1.AuspraegungID = item.AuspraegungId;
						item1.MerkmalGruppe = item.AnalysenMerkmal?.MerkmalGruppe;
						// A blank AnalysenReferenz is stored as the literal EMPTY rather than as
						// empty or null.
						if (string.IsNullOrWhiteSpace(item1.AnalysenReferenz)) item1.AnalysenReferenz = "EMPTY";
					}
					else
					{
						// An existing row is loaded from the data layer first, so the upsert
						// starts from the stored record and only then receives the row's values.
						item1 = ChargeAnalyseData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, item.AnalysenId);
						ReflectionHelper.CopyProperties(item, item1);
						item1.Bezeichnung = !string.IsNullOrWhiteSpace(item.Bezeichnung) ? item.Bezeichnung : item.AnalysenMerkmal?.Bezeichnung;
						item1.AuspraegungID = item.AuspraegungId;
						item1.MerkmalGruppe = item.AnalysenMerkmal?.MerkmalGruppe;
						if (string.IsNullOrWhiteSpace(item1.AnalysenReferenz)) item1.AnalysenReferenz = "EMPTY";
					}
					// The data layer computes the Bewertung from the item and the row's Sollwert
					// and Istwert; mirroring it onto the row lets the write-back below return it
					// to the container.
					item1.Bewertung = ChargeAnalyseData.GetAnalysemerkmalBewertung(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, item1, item.Sollwert, item.Istwert);
					item.Bewertung = item1.Bewertung;
					ChargeAnalyseData.Upsert(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), item1);
					if (item.AnalysenId == 0)
					{
						// Only new rows are written back: AnalysenID comes from item1 after the
						// upsert and is matched to the container row through the $uuid that
						// InsertChargeAnalysenMerkmal assigned.
						item.AnalysenId = item1.AnalysenID;
						// uuid (von neuen analysen) wiederfinden + daten neu befüllen
						if (item.Bag.ExistParameter("$uuid") && !string.IsNullOrEmpty(item.Bag.StringValues["$uuid"])) {
                            // The uuid comparison ignores case; when no container row matches, the
                            // null-conditional Fill calls do nothing.
                            var analysenDc = dc.Analysen.FirstOrDefault(p => string.Equals(p.UuidValue, item.Bag.StringValues["$uuid"], StringComparison.InvariantCultureIgnoreCase));
							analysenDc?.Fill("AnalysenID", item.AnalysenId);
                            analysenDc?.Fill("Bewertung", item.Bewertung);
						}

					}
					countSaved++;
				});

				// Informationen
				if (countDeleted > 0) InfoMessageList.Add($"{countDeleted} Analysen gelöscht.");
				if (countSaved > 0 || countDeleted == 0) InfoMessageList.Add($"{countSaved} Analysen gespeichert.");

				return true;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				return false;
			}
		}

		/// <summary>
		/// Synchronises the ArtikelAnalysenMerkmale of one Artikelnummer and AuspraegungID, keyed
		/// by MerkmalID, including each feature's Bewertungen and Wiederholungen. Changed features
		/// get a full save when new or when their own fields differ, otherwise only their child
		/// lists are saved. merkmalIdSelected returns the MerkmalID of the feature selected at call
		/// time.
		/// </summary>
		public bool UpdateArtikelAnalysenMerkmaleMain(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, out int merkmalIdSelected)
		{
            int countSaved = 0;
            int countDeleted = 0;
        
            // Set before the try, so the out value is 0 when the container is not dirty or the
            // call fails before the selection is read.
            merkmalIdSelected = 0;
            
			try
			{
				// DataContainer->Entity
                var boMainArtikelItem = dc.FromDataContainer(_mandant);
                if (!boMainArtikelItem.Bag.ExistParameter("IsDirty"))
                {
                    return true;
                }
                // With no selected feature the null-conditional passes null to ToInt32.
                merkmalIdSelected = ConversionHelper.ToInt32(ErfassungsHelper.GetSelectedMerkmalItem(boMainArtikelItem)?.MerkmalID);
				IList<int> deletedMerkmalIds = new List<int>();
				IList<ArtikelAnalysenMerkmaleItem> currentMerkmale = new List<ArtikelAnalysenMerkmaleItem>();
				IList<ArtikelAnalysenMerkmaleItem> changedMerkmale = new List<ArtikelAnalysenMerkmaleItem>();

                // SelectedMerkmalBewertungen + SelectedMerkmalWiederholungen an Haupt-Analysenmerkmal zurück geben
                ErfassungsHelper.CopyFromSelectedBewertungen(boMainArtikelItem);
                // Both copies run before the rows are split, so the kept and deleted sets and the
                // child checks below work on features whose Bewertungen and Wiederholungen already
                // hold the edits from the selected sub-lists.
                ErfassungsHelper.CopyFromSelectedWiederholungen(boMainArtikelItem);

				// Aktuell hinzugefügte oder geänderte Zeilen
				
                boMainArtikelItem.ArtikelAnalysenMerkmale.Where(p => !p.Bag.ExistParameter("IsDeleted") ||
					(p.Bag.ExistParameter("IsDeleted") && !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])))
					.ForEach((m) =>
					{
                        currentMerkmale.Add(m);
					});

				// Aktuell gelöschte Zeilen
				
                boMainArtikelItem.ArtikelAnalysenMerkmale.Where(p => p.Bag.ExistParameter("IsDeleted") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])).ForEach((m) =>
					{
                        // Deleted features are tracked by MerkmalID, the same key the Delete call
                        // below uses together with Artikelnummer and AuspraegungID.
                        deletedMerkmalIds.Add(m.MerkmalID);
					});

				// DB-Zustand
				
				var listDbState = Data.ArtikelAnalysenMerkmaleData.Get(_mandant, boMainArtikelItem.Artikelnummer, boMainArtikelItem.AuspraegungID, true);

				// DB-State mit aktuellen Items abgleichen, gelöschte Items bestimmen
				if (currentMerkmale.Count > 0 || listDbState.Count > 0)
				{
					// Gelöschte
                    listDbState.ForEach((mDb) =>
					{
						// A stored feature missing from the kept rows is deleted; rows flagged
						// IsDeleted are absent from currentMerkmale, so they land here too and
						// Distinct later drops the double entry.
						if (currentMerkmale.All((m) => m.MerkmalID  != mDb.MerkmalID ))
                            deletedMerkmalIds.Add(mDb.MerkmalID );

                    });
					// Geänderte
                    listDbState.ForEach((mDb) =>
					{
						var currentsV = currentMerkmale.Where((m) => m.MerkmalID  == mDb.MerkmalID ).ToList();
						foreach (var currM in currentsV)
						{
							bool currMarked = false;
							// A feature is scheduled when the five-flag comparison differs, or
							// otherwise when any Bewertung or Wiederholung carries IsDeleted, so a
							// feature whose only change is a removed child still reaches the child
							// delete code below.
							if (!currM.Equals(mDb, true, true, true, true)) currMarked = true;
							if(!currMarked) // hat der Eintrag ein gelöschten Bewertungseintrag so als ändert markieren. Verarbeitung weiter unter
								if (currM.Bewertungen.Any(p => p.Bag.ExistParameter("IsDeleted") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"]))) currMarked = true;
							if (!currMarked)
								if (currM.Wiederholungen.Any(p => p.Bag.ExistParameter("IsDeleted") && ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"]))) currMarked = true;
							if (currMarked) 
                                changedMerkmale.Add(currM);
						}
                    });
					// Neue Artikel anhängen
					changedMerkmale.AddRange(currentMerkmale.Where((m) => !listDbState.Any((mDb) => mDb.MerkmalID  == m.MerkmalID )));
				}

				// IDs löschen
				if (deletedMerkmalIds.Any(p => p != 0))
				{
					// Each distinct non-zero MerkmalID is deleted for this Artikelnummer and
					// AuspraegungID and counted once.
					deletedMerkmalIds.Where(p => p != 0).Distinct().ForEach((m) =>
					{
                        Data.ArtikelAnalysenMerkmaleData.Delete(_mandant, boMainArtikelItem.Artikelnummer, boMainArtikelItem.AuspraegungID, m);
                        countDeleted++;
					});
				}

				// Änderungen/Neu Anlagen Speichern
				
                changedMerkmale.Remove(p => p.MerkmalID == 0 ); // static class item darf nicht mehr gespeichert werden
				// Per scheduled feature: child deletions first, then either a full save or a save
				// of the child lists.
				foreach (var item in changedMerkmale)
				{
                    // The flagged Bewertungen are copied into their own list first because the
                    // loop below removes them from item.Bewertungen, and a collection must not
                    // change while it is being enumerated.
                    var bewertungenToDel = new List<ArtikelAnalysenMerkmaleBewertungItem>(item.Bewertungen.Where(p => p.Bag.ExistParameter("IsDeleted") &&
                        ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])));
					
                    IList<int> deletedBewertungen = [];
                    foreach (var bewertung in bewertungenToDel)
                    {
                        deletedBewertungen.Add(bewertung.ID);
                        // Once removed, the entry is no longer in the list handed to the saves
                        // below; only non-zero IDs reach the Delete call, so an unsaved Bewertung
                        // simply disappears.
                        item.Bewertungen.Remove(bewertung);
                    }
                    if (deletedBewertungen.Any(p => p != 0))
                    {
						//Löschen der Bewertungen
						deletedBewertungen.Where(p => p != 0).Distinct().ForEach((id) =>
                        {
                            Data.ArtikelAnalysenMerkmaleBewertungenData.Delete(_mandant, id);
                        });
                    }

                    var wiederholungenToDel = new List<ArtikelAnalysenMerkmaleWiederholungItem>(item.Wiederholungen.Where(p => p.Bag.ExistParameter("IsDeleted") &&
						ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])));
					
                    IList<string> deletedwiederholungen = [];
                    foreach (var wiederholung in wiederholungenToDel)
                    {
                        // Wiederholungen are deleted by WiederholungsTyp together with the
                        // feature's Artikelnummer, AuspraegungID and MerkmalID; null types are
                        // skipped and duplicates removed, so each type is deleted once.
                        deletedwiederholungen.Add(wiederholung.WiederholungsTyp);
                        item.Wiederholungen.Remove(wiederholung);
                    }
                    if (deletedwiederholungen.Any(p => p != null))
                    {
						//Löschen der Wiederholungen
						deletedwiederholungen.Where(p => p != null).Distinct().ForEach((s) =>
                        {
                            Data.ArtikelAnalysenMerkmaleWiederholungenData.Delete(_mandant, item.Artikelnummer, item.AuspraegungID, item.MerkmalID, s);
                        });
                    }

                    
					// deep picks a full save or a child-only save. Example: a feature with no
					// stored match, or one whose four-flag comparison differs, gets deep true; one
					// whose four-flag comparison finds no difference keeps deep false.
					bool deep = false;
					var dbItem = listDbState.FirstOrDefault(b => b.MerkmalID  == item.MerkmalID );
                    if (dbItem == null)
                    {
                        deep = true;
                    }
                    else
                    {
                        // This comparison passes false as first flag, unlike the five-flag check
                        // used for scheduling, so a feature can be scheduled yet saved child-only.
                        if (!item.Equals(dbItem, false, true,true,true))
                            deep = true;
                    }

                    if (deep)
					{
						// Änderungen am Hauptdatensatz, auch an abhängigen Datensätzen anstossen
						Data.ArtikelAnalysenMerkmaleData.Save(_mandant, item, true);
						countSaved++;
					}
					else
					{
						// nur Änderungen an abhängigen Datensätzen anstossen
						Data.ArtikelAnalysenMerkmaleBewertungenData.SaveList(_mandant, item, item.Bewertungen);
						// Both child lists are saved against the feature; either path counts as
						// one saved feature.
						Data.ArtikelAnalysenMerkmaleWiederholungenData.SaveList(_mandant, item, item.Wiederholungen);
						countSaved++;
					}
				};

				// Informationen
				if (countDeleted > 0) InfoMessageList.Add($"{countDeleted} Analysenmerkmale gelöscht.");
				// Same message rule as the other Update methods, with Analysenmerkmale in the
				// text.
				if (countSaved > 0 || countDeleted == 0) InfoMessageList.Add($"{countSaved} Analysenmerkmale gespeichert.");

				return true;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				return false;
			}
		}

		/// <summary>
		/// Synchronises the AnalysenMerkmale of one Ressourcen position (BelPosID), keyed by row
		/// ID. Deleted, changed and new rows are found as in UpdateChargenAnalysenMain; writing is
		/// left to PpsRessourcenPosAnalysenMerkmaleData.Save, and for rows that had ID 0 the
		/// resulting ID is written back into the container row with the same $uuid.
		/// </summary>
		public bool UpdateRessourcenAnalysenMerkmaleMain(AnalysenMerkmaleMainRessourcenPosDataContainer dc)
		{
            int countSaved = 0;
            int countDeleted = 0;

			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);
				if (!item.Bag.ExistParameter("IsDirty"))
				{
					return true;
				}

				IList<int> deletedMerkmalIds = new List<int>();
				IList<PpsRessourcenPosAnalysenMerkmaleItem> currentMerkmale = new List<PpsRessourcenPosAnalysenMerkmaleItem>();
				IList<PpsRessourcenPosAnalysenMerkmaleItem> changedMerkmale = new List<PpsRessourcenPosAnalysenMerkmaleItem>();

				// Aktuell hinzugefügte oder geänderte Zeilen
                item.AnalysenMerkmale.Where(p => !p.Bag.ExistParameter("IsDeleted") ||
					(p.Bag.ExistParameter("IsDeleted") && !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])))
					.ForEach((m) =>
					{
                        currentMerkmale.Add(m);
					});

				// Aktuell gelöschte Zeilen
                item.AnalysenMerkmale.Where(p => p.Bag.ExistParameter("IsDeleted") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])).ForEach((m) =>
					{
                        // Rows flagged deleted contribute their row ID; an unsaved row has ID 0
                        // and is filtered out before deleting.
                        deletedMerkmalIds.Add(m.ID);
					});

				// DB-Zustand
				
				var listDbState = Data.PpsRessourcenPosAnalysenMerkmaleData.GetByRessPos(_mandant, item.BelPosID);

                // DB-State mit aktuellen Items abgleichen, gelöschte Items bestimmen
                if (currentMerkmale.Count > 0 || listDbState.Count > 0)
				{
					// Gelöschte
                    listDbState.ForEach((mDb) =>
					{
						// Stored rows without a kept row of the same ID are deleted.
						if (currentMerkmale.All((m) => m.ID != mDb.ID))
							deletedMerkmalIds.Add(mDb.ID);

                    });
					// Geänderte
                    listDbState.ForEach((mDb) =>
                    {
						// Only rows with a non-zero ID are compared with stored rows; a row with
						// ID 0 is handled solely by the new-row step below.
						currentMerkmale.Where((m) => m.ID != 0 && m.ID == mDb.ID).ForEach((m) =>
						{
							if (!m.Equals(mDb, true, true, true))
								changedMerkmale.Add(m);
						});
                    });
					// Neue Analysemerkmale anhängen
					changedMerkmale.AddRange(currentMerkmale.Where((m) => !listDbState.Any((mDb) => mDb.ID == m.ID)));
                }

                // IDs löschen
                if (deletedMerkmalIds.Any(p => p != 0))
                {
					deletedMerkmalIds.Where(p => p != 0).Distinct().ForEach((id) =>
                    {
                        Data.PpsRessourcenPosAnalysenMerkmaleData.Delete(_mandant, id);
                        countDeleted++;
                    });
                }

                // Änderungen/Neu Anlagen Speichern
                changedMerkmale.Remove(p => p.MerkmalID == 0 ); // static class item darf nicht mehr gespeichert werden
                changedMerkmale.ForEach((item) =>
                {
					// Holds the row ID before Save; 0 marks a row whose ID must be returned to the
					// container afterwards. Example: ID 0 before and 42 in item.ID after Save
					// gives Fill of ID with 42 on the matching container row.
					var uuid = item.ID;
                    Data.PpsRessourcenPosAnalysenMerkmaleData.Save(_mandant, item);
					if (uuid == 0)
					{
						// uuid (von neuen analysen) wiederfinden + daten neu befüllen
						if (item.Bag.ExistParameter("$uuid") && !string.IsNullOrEmpty(item.Bag.StringValues["$uuid"])) {
							var analysenDc = dc.Analysenmerkmale.FirstOrDefault(p => string.Equals(p.UuidValue, item.Bag.StringValues["$uuid"], StringComparison.InvariantCultureIgnoreCase));
							// The container row is found by case-insensitive $uuid; with no match
							// the null-conditional call does nothing.
							analysenDc?.Fill("ID", item.ID);
						}
                    }
                    countSaved++;
                });

                // Informationen
                if (countDeleted > 0) InfoMessageList.Add($"{countDeleted} Analysenmerkmale gelöscht.");
                if (countSaved > 0 || countDeleted == 0) InfoMessageList.Add($"{countSaved} Analysenmerkmale gespeichert.");

				return true;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				return false;
			}
		}

		/// <summary>
		/// FaBeleg-position counterpart of UpdateRessourcenAnalysenMerkmaleMain: rows of one BelID
		/// and BelPosID pair are keyed by row ID and go through the same deletion, comparison, save
		/// and $uuid write-back steps.
		/// </summary>
		public bool UpdateFaBelegPosAnalysenMerkmaleMain(AnalysenMerkmaleMainFaBelegPositionDataContainer dc)
		{
			int countSaved = 0;
			int countDeleted = 0;

			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);
				if (!item.Bag.ExistParameter("IsDirty"))
				{
					return true;
				}

				IList<int> deletedMerkmalIds = new List<int>();
				IList<PpsFaBelegePositionenAnalysenMerkmaleItem> currentMerkmale = new List<PpsFaBelegePositionenAnalysenMerkmaleItem>();
				IList<PpsFaBelegePositionenAnalysenMerkmaleItem> changedMerkmale = new List<PpsFaBelegePositionenAnalysenMerkmaleItem>();

				// Aktuell hinzugefügte oder geänderte Zeilen
                item.AnalysenMerkmale.Where(p => !p.Bag.ExistParameter("IsDeleted") ||
					(p.Bag.ExistParameter("IsDeleted") && !ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])))
					.ForEach((m) =>
					{
                        currentMerkmale.Add(m);
					});

				// Aktuell gelöschte Zeilen
                item.AnalysenMerkmale.Where(p => p.Bag.ExistParameter("IsDeleted") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"])).ForEach((m) =>
					{
                        deletedMerkmalIds.Add(m.ID);
					});

				// DB-Zustand
				
				var listDbState = Data.PpsFaBelegePositionenAnalysenMerkmaleData.GetByFaPos(_mandant, item.BelID, item.BelPosID); 

				// DB-State mit aktuellen Items abgleichen, gelöschte Items bestimmen
				if (currentMerkmale.Count > 0 || listDbState.Count > 0)
				{
					// Gelöschte
                    listDbState.ForEach((mDb) =>
                    {
						// Stored rows absent from the kept set are deleted.
						if (currentMerkmale.All((m) => m.ID != mDb.ID))
							deletedMerkmalIds.Add(mDb.ID);

                    });
					// Geänderte
					listDbState.ForEach((mDb) =>
					{
						// This match does not exclude ID 0, so a kept row with ID 0 is compared
						// here only if a stored row also has ID 0; otherwise it is appended as new
						// below.
						currentMerkmale.Where((m) => m.ID == mDb.ID).ForEach((m) =>
						{
							if (!m.Equals(mDb, true, true, true))	
								changedMerkmale.Add(m);
						});
                    });
					// Neue Analysemerkmale anhängen
					changedMerkmale.AddRange(currentMerkmale.Where((m) => !listDbState.Any((mDb) => mDb.ID == m.ID)));
				}

				// IDs löschen
				if (deletedMerkmalIds.Any(p => p != 0))
				{
					deletedMerkmalIds.Where(p => p != 0).Distinct().ForEach((id) =>
					{
						Data.PpsFaBelegePositionenAnalysenMerkmaleData.Delete(_mandant, id);
						countDeleted++;
                    });
				}

                // Änderungen/Neu Anlagen Speichern
                changedMerkmale.Remove(p => p.MerkmalID == 0 ); // static class item darf nicht mehr gespeichert werden
                changedMerkmale.ForEach((item) =>
				{
					// The ID before Save tells whether the row is new; only then is the container
					// row with the same $uuid refilled with the ID.
					var uuid = item.ID;
                    Data.PpsFaBelegePositionenAnalysenMerkmaleData.Save(_mandant, item);
					if (uuid == 0)
					{
						// uuid (von neuen analysen) wiederfinden + daten neu befüllen
						if (item.Bag.ExistParameter("$uuid") && !string.IsNullOrEmpty(item.Bag.StringValues["$uuid"]))
						{
							var analysenDc = dc.Analysenmerkmale.FirstOrDefault(p => string.Equals(p.UuidValue, item.Bag.StringValues["$uuid"], StringComparison.InvariantCultureIgnoreCase));
							analysenDc?.Fill("ID", item.ID);
						}
					}
					countSaved++;
                });

				// Informationen
				if (countDeleted > 0) InfoMessageList.Add($"{countDeleted} Analysenmerkmale gelöscht.");
				if (countSaved > 0 || countDeleted == 0) InfoMessageList.Add($"{countSaved} Analysenmerkmale gespeichert.");

				return true;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				return false;
			}
		}

		/// <summary>
		/// Switches the detail view to the selected ArtikelAnalysenMerkmal: its Bewertungen and
		/// Wiederholungen are loaded into the Selected sub-lists and a new container is built.
		/// Throws OfficeLineException 25020 when no feature is selected; the catch traces it, adds
		/// it to Errors and rethrows.
		/// </summary>
		public ArtikelAnalysenMerkmaleMainArtikelDataContainer UnterElementeAnzeigen(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
            try
            {
                var boMainArtikelItem = dc.FromDataContainer(_mandant);
                var boMerkmalItem = ErfassungsHelper.GetSelectedMerkmalItem(boMainArtikelItem);
                if (boMerkmalItem == null)
                    throw new OfficeLineException(25020, belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.Err_Kein_AnalysenMerkmal_selektiert);
                // uuidActivePosition changes only when the selected feature carries a non-blank
                // $uuid; otherwise the caller's value stays.
                if (boMerkmalItem.Bag.ExistParameter("$uuid") && !string.IsNullOrWhiteSpace(ConversionHelper.ToString(boMerkmalItem.Bag.StringValues["$uuid"]))) 
                    uuidActivePosition = ConversionHelper.ToString(boMerkmalItem.Bag.StringValues["$uuid"]);

                var merkmalId = boMerkmalItem.MerkmalID;
                // The selected sub-lists are filled for the chosen MerkmalID before conversion, so
                // the rebuilt container shows that feature's children;
                // UpdateArtikelAnalysenMerkmaleMain copies them back before saving.
                ErfassungsHelper.SetSelectedMerkmalBewertungen(boMainArtikelItem, merkmalId);
                ErfassungsHelper.SetSelectedMerkmalWiederholungen(boMainArtikelItem, merkmalId);

                var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, boMainArtikelItem);
                // Every rebuilt container in this class, except those from the whole-list Delete
                // methods, is passed through CopyHeader together with the incoming one.
                ErfassungsHelper.CopyHeader(dc, result);

                return result;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

		/// <summary>
		/// Applies the feature chosen in the dropdown of the selected Charge row. The MerkmalID
		/// comes from the selected-merkmal container with the row's $uuid, passes DataClassHelper
		/// validation and must exist as an AnalysenMerkmal; otherwise error 25020 is appended and
		/// the incoming container returned. When the row is unsaved or points at another feature,
		/// it is re-initialised from the feature and the article's target values.
		/// </summary>
		public ChargenAnalysenMainChargeDataContainer AddChargeAnalysenMerkmal(ChargenAnalysenMainChargeDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);
				if (!item.Bag.ExistParameter("IsDirty"))
				{
					return dc;
				}

				// Das aktuelle Analysenmerkmal ermitteln
				var selectedMerkmal = item.Analysen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"])); // im array kann immer nur ein eintrag selektiert sein

                // Only the first selected row is used; without a selection, or without IsDirty
                // above, the incoming container is returned as it came.
                if (selectedMerkmal != null)
				{
                    int merkmalID = selectedMerkmal.MerkmalID;
                    // uuidActivePosition nachfuehren
					string merkmalName = "";
					string merkmalBezeichnung = "";
					
                    // The active position follows the selected row even when the method later
                    // returns early with an error.
                    uuidActivePosition = selectedMerkmal.Bag.StringValues["$uuid"];
					// selektierten merkmals-DataContainer holen + Anpassungen am gerade ermittelten selectedMerkmal übernehmen
					var dcSelectedMerkmal = dc.GetSelectedMerkmaleDataContainers();
					// If no selected-merkmal container matches or none holds a MerkmalID value,
					// merkmalName stays empty and the row's own MerkmalID is used.
					if (dcSelectedMerkmal != null)
					{
						// Copied into a local because a ref parameter cannot be captured by the
						// lambda on the next line.
						string position = uuidActivePosition;
						var selectedMerkmalDataContainer = dcSelectedMerkmal.FirstOrDefault(p => p.UuidValue == position);
						if (selectedMerkmalDataContainer != null)
						{
							if (selectedMerkmalDataContainer.TryGetValue("MerkmalID", out var value1)) // ID selektieren als MerkmalID
							{
								
								merkmalName = ConversionHelper.ToString(value1);
							}
						}
					}

                    if (!string.IsNullOrWhiteSpace(merkmalName)) // Wenn ein Eintrag im Drop-down selektiert wurde
					{
						// DCI->BO
						string errMessage = null;
						// Validation may rewrite merkmalName and merkmalBezeichnung through ref; a
						// returned message is recorded as error 25020 but does not stop
						// processing, the parse below decides.
						DataClassHelper.DoAnalysenMerkmalDataClassValidation(ref merkmalName, ref merkmalBezeichnung, ref errMessage, AppContext);
						if (!string.IsNullOrEmpty(errMessage))
							Errors.AppendError(25020, errMessage);

						// A value that is not an integer becomes 0 and is rejected by the next
						// check. Example: fsadfsadf parses to 0 and yields the NichtVorhanden
						// error formatted with 0.
						if (!int.TryParse(merkmalName, out merkmalID)) merkmalID = 0;
					}

                    Chargen.Entities.AnalysenMerkmaleItem merkmalItem = null;
					// The lookup is skipped for non-positive IDs, which the next check rejects
					// anyway; a failing lookup rethrows and ends up in this method's catch.
					if (merkmalID > 0) {
						merkmalItem = GetAnalysenMerkmaleItem(merkmalID);
                    }

                    if (merkmalID <= 0) // Überprüfung noch bei falschen Namen wie 'fsadfsadf' vor save
					{
						Errors.AppendError(25020, string.Format(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalID));
                        return dc;
                    }
                    
					// Catches a lookup that returned nothing or a different record.
					if (merkmalItem == null || merkmalItem.MerkmalID != merkmalID) // Nochmal überprüfung
					{
						Errors.AppendError(25020, string.Format(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalID));
                        return dc;
                    }

                    // Wenn der chargen analysen eintrag noch nicht mandant gespeichert ist oder andere merkmal id hat, eintrag neu initialisieren
                    if (!(selectedMerkmal.Mandant != 0 && selectedMerkmal.MerkmalID == merkmalID)
                        || selectedMerkmal.AnalysenMerkmal != null && selectedMerkmal.AnalysenMerkmal.MerkmalID != merkmalID)
                    {
                        // Re-initialisation happens unless the row already has a Mandant and this
                        // MerkmalID, and also whenever its attached AnalysenMerkmal has another
                        // ID. Example: a row with Mandant 1 and MerkmalID 4 and dropdown 4 keeps
                        // its entered values; dropdown 6 sets the keys for 6, attaches feature 6
                        // and takes the article's Soll and Toleranz values.
                        InitializeChargenAnalysenMerkmal(Mandant, selectedMerkmal, item.Artikelnummer, item.Charge, item.AuspraegungID, merkmalItem);
                    }

                    ChargenAnalysenMainChargeDataContainer result = ChargenAnalysenMainChargeDataContainer.ToDataContainer(Mandant, item); // Damit wird array/Items/list neue Befüllung bereitgestellt abhaengig der Hauptanalysenmerkmal - welcher auch das Dropdown ist
					ErfassungsHelper.CopyHeader(dc, result);
					return result;
				}

				return dc;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Adds an empty, selected Charge row: other rows are deselected, the new row is
		/// initialised for the Charge's article, AuspraegungID and Charge with an empty
		/// AnalysenMerkmal and gets a fresh $uuid. That uuid becomes the active position and is
		/// what UpdateChargenAnalysenMain later uses to return the generated AnalysenID to this
		/// row.
		/// </summary>
		public ChargenAnalysenMainChargeDataContainer InsertChargeAnalysenMerkmal(ChargenAnalysenMainChargeDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				// Alle selektierten deselektieren
				item.Analysen.Where(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"])).ForEach((m) =>
					{
						// Clearing every other selection leaves at most one selected row for the
						// FirstOrDefault lookups in the Add and AnalysenWertChanged methods.
						m.Bag.ShortValues["IsSelected"] = 0; // Deselektieren
					});

				var newChargeAnalyse = new ChargenAnalysenItem(_mandant);
				// Mandant, keys and the AbaArtikelCharge key are filled now;
				// AddChargeAnalysenMerkmal re-initialises the row when the chosen MerkmalID
				// differs from the one set here.
				InitializeChargenAnalysenMerkmal(Mandant, newChargeAnalyse, item.Artikelnummer, item.Charge, item.AuspraegungID, new Chargen.Entities.AnalysenMerkmaleItem(_mandant));
				// The selection flag uses -1 for set and 0 for cleared throughout this class.
				newChargeAnalyse.Bag.ShortValues["IsSelected"] = -1;
                newChargeAnalyse.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
                uuidActivePosition = newChargeAnalyse.Bag.StringValues["$uuid"];
				item.Analysen.Add(newChargeAnalyse);
                        
				ChargenAnalysenMainChargeDataContainer result = ChargenAnalysenMainChargeDataContainer.ToDataContainer(Mandant, item);
				ErfassungsHelper.CopyHeader(dc, result);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Refreshes the selected Charge row after a value change by calling FillValues(false) on
		/// it and rebuilding the container; without a selection the incoming container is returned
		/// and the active position is left as it was.
		/// </summary>
		public ChargenAnalysenMainChargeDataContainer AnalysenWertChangedChargeAnalysen(ChargenAnalysenMainChargeDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				var selectedMerkmal = item.Analysen.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
                    uuidActivePosition = selectedMerkmal.Bag.StringValues["$uuid"];

                    selectedMerkmal.FillValues(false);

                    ChargenAnalysenMainChargeDataContainer result = ChargenAnalysenMainChargeDataContainer.ToDataContainer(Mandant, item);
					ErfassungsHelper.CopyHeader(dc, result);

					return result;
				}

				return dc;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Same flow as AnalysenWertChangedChargeAnalysen for the selected ArtikelAnalysenMerkmal
		/// row.
		/// </summary>
		public ArtikelAnalysenMerkmaleMainArtikelDataContainer AnalysenWertChangedArtikelAnalysenMerkmal(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				var selectedMerkmal = item.ArtikelAnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					uuidActivePosition = selectedMerkmal.Bag.StringValues["$uuid"];

					selectedMerkmal.FillValues(false);

					var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);
					ErfassungsHelper.CopyHeader(dc, result);

					return result;
				}

				return dc;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Same flow for the selected Ressourcen-position row.
		/// </summary>
		public AnalysenMerkmaleMainRessourcenPosDataContainer AnalysenWertChangedRessourcenPos(AnalysenMerkmaleMainRessourcenPosDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				var selectedMerkmal = item.AnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					uuidActivePosition = selectedMerkmal.Bag.StringValues["$uuid"];

					selectedMerkmal.FillValues(false);

					var result = AnalysenMerkmaleMainRessourcenPosDataContainer.ToDataContainer(Mandant, item);
					ErfassungsHelper.CopyHeader(dc, result);

					return result;
				}

				return dc;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Same flow for the selected FaBeleg-position row.
		/// </summary>
		public AnalysenMerkmaleMainFaBelegPositionDataContainer AnalysenWertChangedFaBelegPos(AnalysenMerkmaleMainFaBelegPositionDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				var selectedMerkmal = item.AnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					uuidActivePosition = selectedMerkmal.Bag.StringValues["$uuid"];

					selectedMerkmal.FillValues(false);

					var result = AnalysenMerkmaleMainFaBelegPositionDataContainer.ToDataContainer(Mandant, item);
					ErfassungsHelper.CopyHeader(dc, result);

					return result;
				}

				return dc;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Artikel counterpart of AddChargeAnalysenMerkmal: resolves the dropdown MerkmalID for the
		/// selected feature row, rejects unknown IDs with error 25020 and the incoming container,
		/// and re-initialises the row from the chosen feature when needed, which also sets
		/// ArtMerkmal, Aktiv, Testmethode, MDE and MitBelegdruck.
		/// </summary>
		public ArtikelAnalysenMerkmaleMainArtikelDataContainer AddArtikelAnalysenMerkmal(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
            try
            {
				var item = dc.FromDataContainer(_mandant);
				if (!item.Bag.ExistParameter("IsDirty"))
				{
					return dc;
				}

				var selectedMerkmal = item.ArtikelAnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					int merkmalID = selectedMerkmal.MerkmalID;
					string merkmalName = "";
					string merkmalBezeichnung = "";
					// Set before validation, so the active position moves to the selected row even
					// on an error return.
					uuidActivePosition = selectedMerkmal.Bag.StringValues["$uuid"];
					// selektierten merkmals-DataContainer holen + Anpassungen am gerade ermittelten selectedMerkmal übernehmen
					var dcSelectedMerkmal = dc.GetSelectedMerkmaleDataContainers();
					if (dcSelectedMerkmal != null)
					{
						string position = uuidActivePosition;
						var selectedMerkmalDataContainer = dcSelectedMerkmal.FirstOrDefault(p => p.UuidValue == position);
						if (selectedMerkmalDataContainer != null)
						{
							if (selectedMerkmalDataContainer.TryGetValue("MerkmalID", out var value1)) // ID selektieren als MerkmalID
							{
								merkmalName = ConversionHelper.ToString(value1);
							}
						}
					}

					if (!string.IsNullOrWhiteSpace(merkmalName)) // Wenn ein Eintrag im Drop-down selektiert wurde
					{
						// DCI->BO
						string errMessage = null;
						DataClassHelper.DoAnalysenMerkmalDataClassValidation(ref merkmalName, ref merkmalBezeichnung, ref errMessage, AppContext);
						if (!string.IsNullOrEmpty(errMessage))
							Errors.AppendError(25020, errMessage);

						if (!int.TryParse(merkmalName, out merkmalID)) merkmalID = 0;
					}

					if (merkmalID <= 0) // Überprüfung noch bei falschen Namen wie 'fsadfsadf' vor save
					{
						Errors.AppendError(25020, string.Format(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalID));
                        return dc;
                    }

                    // CA-Eintraege aus statischen CA-Stammdaten holen
                    var merkmalItem = GetAnalysenMerkmaleItem(merkmalID);
					// A null result or a different MerkmalID means the feature does not exist; the
					// error is recorded and the row stays unchanged.
					if (merkmalItem == null || merkmalItem.MerkmalID != merkmalID) // Nochmal überprüfung
					{
						Errors.AppendError(25020, string.Format(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalID));
                        return dc;
                    }

                    // Wenn der eintrag noch nicht mandant gespeichert ist oder andere merkmal id hat, eintrag neu initialisieren
                    if (!(selectedMerkmal.Mandant != 0 && selectedMerkmal.MerkmalID == merkmalID)
                        || selectedMerkmal.AnalysenMerkmal != null && selectedMerkmal.AnalysenMerkmal.MerkmalID != merkmalID)
                    {
                        // Re-initialisation overwrites keys and feature settings but leaves the
                        // row's Bewertungen and Wiederholungen as they are.
                        InitializeArtikelAnalysenMerkmal(Mandant, selectedMerkmal, item.Artikelnummer, item.AuspraegungID, merkmalItem);
                    }

                    var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item); // Damit wird array/Items/list neue Befüllung bereitgestellt abhaengig der Hauptanalysenmerkmal - welcher auch das Dropdown ist
					ErfassungsHelper.CopyHeader(dc, result);

					return result;
				}

				return dc;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Ressourcen-position counterpart with the same resolution and checks; re-initialisation
		/// sets Mandant, BelPosID, MerkmalID and the feature.
		/// </summary>
		public AnalysenMerkmaleMainRessourcenPosDataContainer AddRessourceAnalysenMerkmal(AnalysenMerkmaleMainRessourcenPosDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);
				if (!item.Bag.ExistParameter("IsDirty"))
				{
					return dc;
				}

				var selectedMerkmal = item.AnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					int merkmalID = selectedMerkmal.MerkmalID;
					string merkmalName = "";
					string merkmalBezeichnung = "";
					uuidActivePosition = selectedMerkmal.Bag.StringValues["$uuid"];
					// selektierten merkmals-DataContainer holen + Anpassungen am gerade ermittelten selectedMerkmal übernehmen
					var dcSelectedMerkmal = dc.GetSelectedMerkmaleDataContainers();
					if (dcSelectedMerkmal != null)
					{
						string position = uuidActivePosition;
						var selectedMerkmalDataContainer = dcSelectedMerkmal.FirstOrDefault(p => p.UuidValue == position);
						if (selectedMerkmalDataContainer != null)
						{
							if (selectedMerkmalDataContainer.TryGetValue("MerkmalID", out var value1)) // ID selektieren als MerkmalID
							{
								
								merkmalName = ConversionHelper.ToString(value1);
							}
						}
					}
					if (!string.IsNullOrWhiteSpace(merkmalName)) // Wenn ein Eintrag im Drop-down selektiert wurde
					{
						// DCI->BO
						string errMessage = null;
						DataClassHelper.DoAnalysenMerkmalDataClassValidation(ref merkmalName, ref merkmalBezeichnung, ref errMessage, AppContext);
						if (!string.IsNullOrEmpty(errMessage))
							Errors.AppendError(25020, errMessage);

						if (!int.TryParse(merkmalName, out merkmalID)) merkmalID = 0;
					}

					if (merkmalID <= 0) // Überprüfung noch bei falschen Namen wie 'fsadfsadf' vor save
					{
						Errors.AppendError(25020, string.Format(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalID));
                        return dc;
                    }

                    // CA-Eintraege aus statischen CA-Stammdaten holen
                    var merkmalItem = GetAnalysenMerkmaleItem(merkmalID);
					if (merkmalItem == null || merkmalItem.MerkmalID != merkmalID) // Nochmal überprüfung
					{
						Errors.AppendError(25020, string.Format(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalID));
                        return dc;
                    }

                    // Wenn der eintrag noch nicht mandant gespeichert ist oder andere merkmal id hat, eintrag neu initialisieren
                    if (!(selectedMerkmal.Mandant != 0 && selectedMerkmal.MerkmalID == merkmalID)
                        || selectedMerkmal.AnalysenMerkmal != null && selectedMerkmal.AnalysenMerkmal.MerkmalID != merkmalID)
                    {
                        InitializeRessourceAnalysenMerkmal(selectedMerkmal, item.BelPosID, merkmalItem);
                    }

                    var result = AnalysenMerkmaleMainRessourcenPosDataContainer.ToDataContainer(Mandant, item); // Damit wird array/Items/list neue Befüllung bereitgestellt abhaengig der Hauptanalysenmerkmal - welcher auch das Dropdown ist
					ErfassungsHelper.CopyHeader(dc, result);

					return result;
				}

				return dc;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// FaBeleg-position counterpart with the same resolution and checks; re-initialisation also
		/// sets BelID.
		/// </summary>
		public AnalysenMerkmaleMainFaBelegPositionDataContainer AddFaBelegPosAnalysenMerkmal(AnalysenMerkmaleMainFaBelegPositionDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);
				if (!item.Bag.ExistParameter("IsDirty"))
				{
					return dc;
				}

				var selectedMerkmal = item.AnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					int merkmalID = selectedMerkmal.MerkmalID;
					string merkmalName = "";
					string merkmalBezeichnung = "";
					uuidActivePosition = selectedMerkmal.Bag.StringValues["$uuid"];
					// selektierten merkmals-DataContainer holen + Anpassungen am gerade ermittelten selectedMerkmal übernehmen
					var dcSelectedMerkmal = dc.GetSelectedMerkmaleDataContainers();
					if (dcSelectedMerkmal != null)
					{
						string position = uuidActivePosition;
						var selectedMerkmalDataContainer = dcSelectedMerkmal.FirstOrDefault(p => p.UuidValue == position);
						if (selectedMerkmalDataContainer != null)
						{
							if (selectedMerkmalDataContainer.TryGetValue("MerkmalID", out var value1)) // ID selektieren als MerkmalID
							{
								
								merkmalName = ConversionHelper.ToString(value1);
							}
						}
					}
					if (!string.IsNullOrWhiteSpace(merkmalName)) // Wenn ein Eintrag im Drop-down selektiert wurde
					{
						// DCI->BO
						string errMessage = null;
						DataClassHelper.DoAnalysenMerkmalDataClassValidation(ref merkmalName, ref merkmalBezeichnung, ref errMessage, AppContext);
						if (!string.IsNullOrEmpty(errMessage))
							Errors.AppendError(25020, errMessage);

						if (!int.TryParse(merkmalName, out merkmalID)) merkmalID = 0;
					}

					if (merkmalID <= 0) // Überprüfung noch bei falschen Namen wie 'fsadfsadf' vor save
					{
						Errors.AppendError(25020, string.Format(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalID));
                        return dc;
                    }

                    // CA-Eintraege aus statischen CA-Stammdaten holen
                    var merkmalItem = GetAnalysenMerkmaleItem(merkmalID);
					if (merkmalItem == null || merkmalItem.MerkmalID != merkmalID) // Nochmal überprüfung
					{
						Errors.AppendError(25020, string.Format(belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalID));
                        return dc;
                    }

                    // Wenn der eintrag noch nicht mandant gespeichert ist oder andere merkmal id hat, eintrag neu initialisieren
                    if (!(selectedMerkmal.Mandant != 0 && selectedMerkmal.MerkmalID == merkmalID)
                        || selectedMerkmal.AnalysenMerkmal != null && selectedMerkmal.AnalysenMerkmal.MerkmalID != merkmalID)
                    {
                        InitializeFaBelegPosAnalysenMerkmal(selectedMerkmal, item.BelID, item.BelPosID, merkmalItem);
                    }

                    var result = AnalysenMerkmaleMainFaBelegPositionDataContainer.ToDataContainer(Mandant, item); // Damit wird array/Items/list neue Befüllung bereitgestellt abhaengig der Hauptanalysenmerkmal - welcher auch das Dropdown ist
					ErfassungsHelper.CopyHeader(dc, result);

					return result;
				}

				return dc;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Appends a new, selected ArtikelAnalysenMerkmal row with a fresh $uuid after deselecting
		/// the others; initialising it for the article and AuspraegungID with an empty
		/// AnalysenMerkmal already marks it Aktiv. The returned uuid becomes the active position.
		/// </summary>
		public ArtikelAnalysenMerkmaleMainArtikelDataContainer InsertArtikelAnalysenMerkmal(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				// Alle selektierten deselektieren
				item.ArtikelAnalysenMerkmale.Where(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"])).ForEach((m) =>
					{
						m.Bag.ShortValues["IsSelected"] = 0; // Deselektieren
					});

				var newChargeAnalyse = new ArtikelAnalysenMerkmaleItem(_mandant);
				InitializeArtikelAnalysenMerkmal(Mandant, newChargeAnalyse, item.Artikelnummer, item.AuspraegungID, new Chargen.Entities.AnalysenMerkmaleItem(_mandant));
				newChargeAnalyse.Bag.ShortValues["IsSelected"] = -1;
                newChargeAnalyse.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
				uuidActivePosition = newChargeAnalyse.Bag.StringValues["$uuid"];
				item.ArtikelAnalysenMerkmale.Add(newChargeAnalyse);

				var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);
				ErfassungsHelper.CopyHeader(dc, result);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Appends a new, selected row for the Ressourcen position with a fresh $uuid;
		/// UpdateRessourcenAnalysenMerkmaleMain later finds it by that uuid to return its ID.
		/// </summary>
		public AnalysenMerkmaleMainRessourcenPosDataContainer InsertRessourcenAnalysenMerkmal(AnalysenMerkmaleMainRessourcenPosDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				// Alle selektierten deselektieren
				item.AnalysenMerkmale.Where(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"])).ForEach((m) =>
					{
						m.Bag.ShortValues["IsSelected"] = 0; // Deselektieren
					});

				var newRessourcePosAnalysen = new PpsRessourcenPosAnalysenMerkmaleItem(_mandant);
				InitializeRessourceAnalysenMerkmal(newRessourcePosAnalysen, item.BelPosID, new Chargen.Entities.AnalysenMerkmaleItem(_mandant));
				newRessourcePosAnalysen.Bag.ShortValues["IsSelected"] = -1;
                newRessourcePosAnalysen.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
				uuidActivePosition = newRessourcePosAnalysen.Bag.StringValues["$uuid"];
				item.AnalysenMerkmale.Add(newRessourcePosAnalysen);

				var result = AnalysenMerkmaleMainRessourcenPosDataContainer.ToDataContainer(Mandant, item);
				ErfassungsHelper.CopyHeader(dc, result);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Adds an empty Bewertung for the selected feature. The entry goes into
		/// SelectedMerkmalBewertungen, the detail list, while the deselection runs over the
		/// feature's own Bewertungen; the detail list reaches the feature when
		/// UpdateArtikelAnalysenMerkmaleMain copies it back. Without a selected feature nothing is
		/// added, but the container is still rebuilt.
		/// </summary>
		internal ArtikelAnalysenMerkmaleMainArtikelDataContainer InsertArtikelAnalysenMerkmalBewertung(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				// Aktuell selektiertes Merkmal
				var selectedMerkmal = item.ArtikelAnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					// Alle selektierten Bewertungen ermitteln, und selektion aufheben
					selectedMerkmal.Bewertungen.Where(p => p.Bag.ExistParameter("IsSelected") &&
						ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"])).ForEach((m) =>
						{
							m.Bag.ShortValues["IsSelected"] = 0;
						});

					var newBewertung = new ArtikelAnalysenMerkmaleBewertungItem();
					// Keys come from the parent feature; for a Bool feature the value and
					// Bewertung start at 0.
					InitializeArtikelAnalysenMerkmalBewertung(Mandant, newBewertung, selectedMerkmal);
					newBewertung.Bag.ShortValues["IsSelected"] = -1;
                    newBewertung.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
                    uuidActivePosition = newBewertung.Bag.StringValues["$uuid"];
					// Zu aktuellem Datensatz hinzufügen
					item.SelectedMerkmalBewertungen.Add(newBewertung);
				}

				var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);
				ErfassungsHelper.CopyHeader(dc, result);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Wiederholung counterpart of InsertArtikelAnalysenMerkmalBewertung: a new entry keyed to
		/// the selected feature is added to SelectedMerkmalWiederholungen and becomes the active
		/// position. WiederholungsTyp is left unset, and an entry whose type is still null is
		/// skipped by the Update method's child deletion.
		/// </summary>
		internal ArtikelAnalysenMerkmaleMainArtikelDataContainer InsertArtikelAnalysenMerkmalWiederholung(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				// Aktuell selektiertes Merkmal
				var selectedMerkmal = item.ArtikelAnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					// Alle selektierten Wiederholungen ermitteln, und selektion aufheben
					selectedMerkmal.Wiederholungen.Where(p => p.Bag.ExistParameter("IsSelected") &&
						ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"])).ForEach((m) =>
						{
							m.Bag.ShortValues["IsSelected"] = 0;
						});

					var newWiederholung = new ArtikelAnalysenMerkmaleWiederholungItem();
					InitializeArtikelAnalysenMerkmalWiederholung(newWiederholung, selectedMerkmal);
					newWiederholung.Bag.ShortValues["IsSelected"] = -1;
                    newWiederholung.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
                    uuidActivePosition = newWiederholung.Bag.StringValues["$uuid"];
					// Zu aktuellem Datensatz hinzufügen
					item.SelectedMerkmalWiederholungen.Add(newWiederholung);
				}

				var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);
				ErfassungsHelper.CopyHeader(dc, result);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Appends a new, selected row for the BelID and BelPosID pair with a fresh $uuid after
		/// deselecting the others.
		/// </summary>
		public AnalysenMerkmaleMainFaBelegPositionDataContainer InsertFaBelegPosAnalysenMerkmal(AnalysenMerkmaleMainFaBelegPositionDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				// DataContainer->Entity
				var item = dc.FromDataContainer(_mandant);

				// Alle selektierten deselektieren
                item.AnalysenMerkmale.Where(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"])).ForEach((m) =>
					{
						m.Bag.ShortValues["IsSelected"] = 0; // Deselektieren
					});

                var newPositionAnalysen = new PpsFaBelegePositionenAnalysenMerkmaleItem(_mandant);
                InitializeFaBelegPosAnalysenMerkmal(newPositionAnalysen, item.BelID, item.BelPosID, new Chargen.Entities.AnalysenMerkmaleItem(_mandant));
                newPositionAnalysen.Bag.ShortValues["IsSelected"] = -1;
                newPositionAnalysen.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
				uuidActivePosition = newPositionAnalysen.Bag.StringValues["$uuid"];
                item.AnalysenMerkmale.Add(newPositionAnalysen);

				var result = AnalysenMerkmaleMainFaBelegPositionDataContainer.ToDataContainer(Mandant, item);
				ErfassungsHelper.CopyHeader(dc, result);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Deletes every Charge row in the container right away through ChargeAnalyseData, clears
		/// the list and re-reads the Charge by Artikelnummer, Charge and AuspraegungID. The result
		/// is built from that re-read without CopyHeader, and uuidActivePosition is not changed. An
		/// empty list returns the incoming container.
		/// </summary>
		public ChargenAnalysenMainChargeDataContainer DeleteChargeAnalysen(ChargenAnalysenMainChargeDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);
				if (!item.Analysen.Any()) return dc;

				// Alle löschen
				foreach (var analyse in item.Analysen)
				{
                    // Uses the same connection and transaction source as the Update methods.
                    ChargeAnalyseData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, analyse.AnalysenId);
				}

				// A full re-read follows, so the returned rows are whatever the data layer now
				// reports, not the emptied list.
				item.Analysen.Clear();

				// Comitted wird erst wenn der Auftrag abgeschlossen wird, daher muss man per GET erneut die Daten zurückholen
				item = GetChargenAnalysenMainChargeItem(item.Artikelnummer, item.Charge, item.AuspraegungID);
				var result = ChargenAnalysenMainChargeDataContainer.ToDataContainer(Mandant, item);

				return result;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                Errors.AppendException(e);
                throw;
            }
        }

		/// <summary>
		/// Artikel counterpart: each feature entity is handed to
		/// ArtikelAnalysenMerkmaleData.Delete, then the article and AuspraegungID are re-read.
		/// </summary>
		public ArtikelAnalysenMerkmaleMainArtikelDataContainer DeleteArtikelAnalysenMerkmale(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);
				if (!item.ArtikelAnalysenMerkmale.Any()) return dc;

				// Alle löschen
				foreach (var analyse in item.ArtikelAnalysenMerkmale)
				{
					Data.ArtikelAnalysenMerkmaleData.Delete(_mandant, analyse);
				}

				item.ArtikelAnalysenMerkmale.Clear();

				// Comitted wird erst wenn der Auftrag abgeschlossen wird, daher muss man per GET erneut die Daten zurückholen
				item = GetArtikelAnalysenMerkmaleMainArtikelItem(item.Artikelnummer, item.AuspraegungID);
				var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Flags Bewertungen for deletion without touching the data layer; the delete itself
		/// happens in UpdateArtikelAnalysenMerkmaleMain, which removes flagged Bewertungen and
		/// deletes their non-zero IDs. Every entry of SelectedMerkmalBewertungen is flagged,
		/// whether selected or not.
		/// </summary>
		internal ArtikelAnalysenMerkmaleMainArtikelDataContainer DeleteArtikelAnalysenMerkmalBewertung(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);

				// Aktuell selektiertes Merkmal
				var selectedMerkmal = item.ArtikelAnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					item.SelectedMerkmalBewertungen.ForEach(p =>
					{
						p.Bag.ShortValues["IsDeleted"] = -1;
						// The entry in the feature's own Bewertungen with the same ID is flagged
						// selected and deleted, so the Update method's child check marks the
						// feature as changed even when nothing else differs.
						var bewertung = selectedMerkmal.Bewertungen.FirstOrDefault(b => b.ID == p.ID);
						if (bewertung != null)
						{
							bewertung.Bag.ShortValues["IsSelected"] = -1;
							bewertung.Bag.ShortValues["IsDeleted"] = -1;
						}
                    });
				}

				var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);
				ErfassungsHelper.CopyHeader(dc, result);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Wiederholung counterpart: flags every entry of SelectedMerkmalWiederholungen as deleted
		/// and flags the feature's own Wiederholung found by Artikelnummer, AuspraegungID and
		/// MerkmalID as selected and deleted; removal happens on the next
		/// UpdateArtikelAnalysenMerkmaleMain call.
		/// </summary>
		internal ArtikelAnalysenMerkmaleMainArtikelDataContainer DeleteArtikelAnalysenMerkmalWiederholungen(ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);

				// Aktuell selektiertes Merkmal
				var selectedMerkmal = item.ArtikelAnalysenMerkmale.FirstOrDefault(p => p.Bag.ExistParameter("IsSelected") &&
					ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]));

				if (selectedMerkmal != null)
				{
					item.SelectedMerkmalWiederholungen.ForEach(p =>
					{
						p.Bag.ShortValues["IsDeleted"] = -1;
						selectedMerkmal.Wiederholungen.FirstOrDefault(w => w.Artikelnummer == p.Artikelnummer
							&& w.AuspraegungID == p.AuspraegungID && w.MerkmalID == p.MerkmalID).Bag.ShortValues["IsSelected"] = -1;
						selectedMerkmal.Wiederholungen.FirstOrDefault(b => b.Artikelnummer == p.Artikelnummer
							&& b.AuspraegungID == p.AuspraegungID && b.MerkmalID == p.MerkmalID).Bag.ShortValues["IsDeleted"] = -1;
					});
				}

				var result = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);
				ErfassungsHelper.CopyHeader(dc, result);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// Ressourcen-position counterpart: deletes each row entity at once, then re-reads the
		/// position by BelPosID.
		/// </summary>
		public AnalysenMerkmaleMainRessourcenPosDataContainer DeleteRessourcePosAnalysenMerkmale(AnalysenMerkmaleMainRessourcenPosDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);
				if (!item.AnalysenMerkmale.Any()) return dc;

				// Alle löschen
				foreach (var analyse in item.AnalysenMerkmale)
				{
					Data.PpsRessourcenPosAnalysenMerkmaleData.Delete(_mandant, analyse);
				}

				item.AnalysenMerkmale.Clear();

				// Comitted wird erst wenn der Auftrag abgeschlossen wird, daher muss man per GET erneut die Daten zurückholen
				item = GetAnalysenMerkmaleMainRessourceItem(item.BelPosID);
				var result = AnalysenMerkmaleMainRessourcenPosDataContainer.ToDataContainer(Mandant, item);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

		/// <summary>
		/// FaBeleg-position counterpart: deletes each row entity at once, then re-reads the
		/// position by BelID and BelPosID.
		/// </summary>
		public AnalysenMerkmaleMainFaBelegPositionDataContainer DeleteFaBelegPosAnalysenMerkmale(AnalysenMerkmaleMainFaBelegPositionDataContainer dc, ref string uuidActivePosition)
		{
			try
			{
				var item = dc.FromDataContainer(_mandant);
                if (!item.AnalysenMerkmale.Any()) return dc;

				// Alle löschen
                foreach (var analyse in item.AnalysenMerkmale)
				{
                    Data.PpsFaBelegePositionenAnalysenMerkmaleData.Delete(_mandant, analyse);
				}

                item.AnalysenMerkmale.Clear();

                // Comitted wird erst wenn der Auftrag abgeschlossen wird, daher muss man per GET erneut die Daten zurückholen
                item = GetAnalysenMerkmaleMainFaBelegPositionItem(item.BelID, item.BelPosID);
				var result = AnalysenMerkmaleMainFaBelegPositionDataContainer.ToDataContainer(Mandant, item);

				return result;
			}
			catch (Exception e)
			{
				TraceLog.LogException(e);
				Errors.AppendException(e);
				throw;
			}
		}

        /// <summary>
        /// Fills a Charge row for a chosen feature: keys with the Mandant ID taken from the bound
        /// _mandant, the feature as AnalysenMerkmal, the AbaArtikelCharge key, and, when the
        /// article defines this feature, the article's Sollwert and Toleranz values.
        /// </summary>
        private void InitializeChargenAnalysenMerkmal(Mandant man, ChargenAnalysenItem item, string artikelnummer, string charge, int auspraegungId, Chargen.Entities.AnalysenMerkmaleItem merkmalItem)
		{
			item.Mandant = _mandant.Id;
			item.Artikelnummer = artikelnummer;
			item.Charge = charge;
			item.AuspraegungId = auspraegungId;
			item.MerkmalID = merkmalItem.MerkmalID;
            item.AnalysenMerkmal = (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)merkmalItem.Clone();
            // Built after Artikelnummer, AuspraegungId and Charge are set, since it is derived
            // from those three row fields.
            item.AbaArtikelCharge = Chargen.Helper.ChargeHelper.GetAbaArtikelChargeKey(item.Artikelnummer, item.AuspraegungId, item.Charge);

            // DC befüllen mit Werten des ArtikelAnalysenMerkmal (falls vorhanden)
			var itemArtikelAnalysenMerkmal = ErfassungsHelper.GetArtikelAnalysenMerkmaleItem(_mandant, artikelnummer, auspraegungId, merkmalItem.MerkmalID, false);
			// Without an article-level definition the row keeps its existing Soll and Toleranz
			// fields.
			if (itemArtikelAnalysenMerkmal != null)
			{
				// Sollwert & Co
				switch (merkmalItem.Type)
				{
                    // Only the typed triple matching the feature's Type is copied: Date and Text
                    // have their own fields and every other type uses the numeric ones. Example: a
                    // Text feature copies SollwertText and both Toleranz texts and leaves
                    // SollwertNum as it was.
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.Date:
						item.SollwertDate = itemArtikelAnalysenMerkmal.SollwertDate;
						item.ToleranzAbsolutMinDate = itemArtikelAnalysenMerkmal.ToleranzAbsolutMinDate;
						item.ToleranzAbsolutMaxDate = itemArtikelAnalysenMerkmal.ToleranzAbsolutMaxDate;
						break;
					case belnetor.Shared.Data.UserDefinedFieldTypEnum.Text:
						item.SollwertText = itemArtikelAnalysenMerkmal.SollwertText;
						item.ToleranzAbsolutMinText = itemArtikelAnalysenMerkmal.ToleranzAbsolutMinText;
						item.ToleranzAbsolutMaxText = itemArtikelAnalysenMerkmal.ToleranzAbsolutMaxText;
						break;
					default:
						item.SollwertNum = itemArtikelAnalysenMerkmal.SollwertNum;
						item.ToleranzAbsolutMinNum = itemArtikelAnalysenMerkmal.ToleranzAbsolutMinNum;
						item.ToleranzAbsolutMaxNum = itemArtikelAnalysenMerkmal.ToleranzAbsolutMaxNum;
						break;
				}
				// Universell
				item.Sollwert = itemArtikelAnalysenMerkmal.Sollwert;
				item.ToleranzAbsolutMin = itemArtikelAnalysenMerkmal.ToleranzAbsolutMin;
				item.ToleranzAbsolutMax = itemArtikelAnalysenMerkmal.ToleranzAbsolutMax;				
			}
		}

		/// <summary>
		/// Fills an article feature row from a chosen feature: keys, the feature as
		/// AnalysenMerkmal, the ArtMerkmal key built from Artikelnummer, AuspraegungID and
		/// MerkmalID, Aktiv set to true, and Testmethode, MDE and MitBelegdruck taken from the
		/// feature.
		/// </summary>
		private void InitializeArtikelAnalysenMerkmal(Mandant man, ArtikelAnalysenMerkmaleItem item, string artikelnummer, int auspraegungId, Chargen.Entities.AnalysenMerkmaleItem merkmalItem)
		{
			item.Mandant = _mandant.Id;
			item.Artikelnummer = artikelnummer;
			item.AuspraegungID = auspraegungId;
			item.MerkmalID = merkmalItem.MerkmalID;
            item.AnalysenMerkmal = (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)merkmalItem.Clone();

            item.ArtMerkmal = Chargen.Helper.ChargeHelper.GetArtikelAnalysenMerkmalKey(item.Artikelnummer, item.AuspraegungID, item.MerkmalID );
            item.Aktiv = true;
            item.Testmethode = merkmalItem.Testmethode;
            item.MDE = ConversionHelper.ToBoolean(merkmalItem.MDE);
            item.MitBelegdruck = merkmalItem.MitBelegdruck;
        }

        /// <summary>
        /// Keys for a new Bewertung come from the parent feature row. The AnalysenMerkmal is
        /// rebuilt for the given Mandant from the parent's feature; without a parent feature it
        /// stays unset and the Bool start values are not applied.
        /// </summary>
        private void InitializeArtikelAnalysenMerkmalBewertung(Mandant man, ArtikelAnalysenMerkmaleBewertungItem item, ArtikelAnalysenMerkmaleItem parentItem)
        {
            item.Mandant = parentItem.Mandant;
            item.Artikelnummer = parentItem.Artikelnummer;
            item.AuspraegungID = parentItem.AuspraegungID;
            item.MerkmalID  = parentItem.MerkmalID ;
            if (parentItem.AnalysenMerkmal != null)
            {
                item.AnalysenMerkmal = new Chargen.Entities.AnalysenMerkmaleItem(man, parentItem.AnalysenMerkmal.Clone());
				// Type is nullable; GetValueOrDefault turns null into the enum's default value
				// before the Bool comparison.
				if (item.AnalysenMerkmal.Type.GetValueOrDefault() == belnetor.Shared.Data.UserDefinedFieldTypEnum.Bool)
				{
					// Erster Eintrag wird immer mit False belegt
					item.WertNum = 0;
					item.Bewertung = 0;
				}
            }
        }

        /// <summary>
        /// Only the four key fields come from the parent; every other field of the new Wiederholung
        /// keeps its initial value.
        /// </summary>
        private void InitializeArtikelAnalysenMerkmalWiederholung(ArtikelAnalysenMerkmaleWiederholungItem item, ArtikelAnalysenMerkmaleItem parentItem)
        {
            item.Mandant = parentItem.Mandant;
            item.Artikelnummer = parentItem.Artikelnummer;
            item.AuspraegungID = parentItem.AuspraegungID;
            item.MerkmalID  = parentItem.MerkmalID ;
        }

        /// <summary>
        /// Binds a Ressourcen-position row to the bound Mandant, the position and a feature; used
        /// for new rows with an empty feature and by AddRessourceAnalysenMerkmal once a feature is
        /// chosen.
        /// </summary>
        private void InitializeRessourceAnalysenMerkmal(PpsRessourcenPosAnalysenMerkmaleItem item, int belPosId, Chargen.Entities.AnalysenMerkmaleItem merkmalItem)
		{
			item.Mandant = _mandant.Id;
			item.BelPosID = belPosId;
			item.MerkmalID = merkmalItem.MerkmalID;
            item.AnalysenMerkmal = (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)merkmalItem.Clone();
        }

        /// <summary>
        /// FaBeleg-position counterpart that also sets BelID.
        /// </summary>
        private void InitializeFaBelegPosAnalysenMerkmal(PpsFaBelegePositionenAnalysenMerkmaleItem item, int belId, int belPosId, Chargen.Entities.AnalysenMerkmaleItem merkmalItem)
        {
            item.Mandant = _mandant.Id;
            item.BelID = belId;
            item.BelPosID = belPosId;
            item.MerkmalID = merkmalItem.MerkmalID;
            item.AnalysenMerkmal = (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)merkmalItem.Clone();
        }

        /// <summary>
        /// Releases references only: _mandant and _errors become null while the message list is
        /// kept. After Dispose the Errors property yields a fresh empty holder and Mandant returns
        /// null.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposedValue)
            {
                if (disposing)
                {
                    _mandant = null;
                    _errors = null;
                }

                _disposedValue = true;
            }
        }

        /// <summary>
        /// Public entry of the IDisposable pattern; repeated calls are ignored through
        /// _disposedValue.
        /// </summary>
        public void Dispose()
        {
            Dispose(disposing: true);
        }
    }
}
