/*
 * Loads, checks and saves Versandeinheiten for one Mandant, collecting problems in a shared
 * ApplicationStateInfo and notes in an info list that callers read after each call.
 * GetVersandeinheit loads a main container through VersandeinheitHelper, and GotoVersandeinheit
 * takes the first selected picking item and reloads by its unit number and year. Save checks every
 * position not marked as deleted with ValidateMengenPosition, copies UI values onto the pallet
 * master, empties the deleted positions and runs the PalettenManager, optionally inside a
 * transaction it opens and commits itself. SaveMengenPosition checks one quantity position and
 * writes a JSON snapshot of it into a data container without a database call. The PalettenManager
 * is created on the first Save and reused afterwards.
 */
using Newtonsoft.Json;
using belnetor.RENROZO.Paletten;

using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.MengenPosition;
using belnetor.Sage100.Wawi.RENROZO.RealTimeData;
using belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
    public class VersandeinheitenManager : IDisposable
    {
        #region Private Felder

        // Referenz auf das aktive Mandant-Objekt.
        private Mandant _mandant;
        /// <summary>
        /// Read once in the constructor from the current user and passed to every PalettenManager
        /// created here.
        /// </summary>
        private string _mitarbeiterNummer;
        /// <summary>
        /// Stays null until CreatePalettenManager runs, which Save triggers on its first call.
        /// </summary>
        private PalettenManager _palManager;
        private ApplicationContext _appContext;
        /// <summary>
        /// Shared by all methods: GotoVersandeinheit and Save clear it at the start, and Save's
        /// result depends on its error count.
        /// </summary>
        private ApplicationStateInfo _errors;
        /// <summary>
        /// Filled only by Save when nothing changed, and never cleared except by Dispose, so
        /// entries from earlier calls remain.
        /// </summary>
        private IList<string> _infoMessageList;
        /// <summary>
        /// Makes repeated Dispose calls do nothing.
        /// </summary>
        private bool _disposedValue;
        #endregion

        /// <summary>
        /// Erzeugt Versandeinheiten-Manager.
        /// </summary>
        /// <param name="man">Mandant.</param>
        /// <param name="appContext">Anwendungskontext.</param>
        public VersandeinheitenManager(Mandant man, ApplicationContext appContext)
        {
            _mandant = man ?? throw new ArgumentNullException(nameof(man));
            _appContext = appContext ?? throw new ArgumentNullException(nameof(appContext));
            // The number is kept as a string, so it reflects the user at construction time.
            _mitarbeiterNummer = man.GetMitarbeiternummer(_appContext.CurrentUser);

            _errors = new ApplicationStateInfo();
            _infoMessageList = new List<string>();
        }

        #region Public Eigenschaften

        /// <summary>
        /// Ruft das aktuelle Mandanten-Objekt ab.
        /// </summary>
        public Mandant Mandant => _mandant;

        /// <summary>
        /// Ruft den Mitarbeiternummer ab.
        /// </summary>
        public string MitarbeiterNummer => _mitarbeiterNummer;


        /// <summary>
        /// Ruft den Palettenmanager ab.
        /// </summary>
        public PalettenManager PalManager => _palManager;


        /// <summary>
        /// Ruft den ApplicationContext ab.
        /// </summary>
        public ApplicationContext AppContext => _appContext;


        /// <summary>
        /// Ruft die Fehlerinformationen ab.
        /// </summary>
        public ApplicationStateInfo Errors => _errors ?? (_errors = new ApplicationStateInfo());

        /// <summary>
        /// Returns the live list, which is null after Dispose.
        /// </summary>
        public IList<string> InfoMessageList => _infoMessageList;

        #endregion


        #region Status/Message-Methoden

        /// <summary>
        /// Ruft eine kurze Zusammenfassung der eventuell angefallenen
        /// Informationsmeldungen des letzten Abfragevorgangs ab.
        /// </summary>
        /// <returns>Informationen zur Abfrage.</returns>
        public string GetInfoMessageSummary()
        {
            // Formatting is left to HelperFunctions, which receives the whole accumulated list.
            return HelperFunctions.GetInfoMessageSummary(_infoMessageList);
        }

        #endregion


        #region Versandeinheiten-Methoden

        /// <summary>
        /// Loads the unit via VersandeinheitHelper; clearErrors lets the caller decide whether
        /// earlier messages survive. Any exception is logged, appended to Errors and turned into a
        /// null result, so callers must check for null and inspect Errors.
        /// </summary>
        public VersandeinheitMainContainer GetVersandeinheit(long versandeinheit, short belegjahr, bool clearErrors)
        {
            try
            {
                if (clearErrors)
                    Errors.Clear();

                VersandeinheitMainContainer versandeinheitMain =
                    VersandeinheitHelper.GetVersandeinheitMainContainer(_mandant, versandeinheit, belegjahr, true);
                return versandeinheitMain;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
                return null;
            }
        }


        /// <summary>
        /// Accepts only the callers "KommissionierungIn" and "KommissionierungOut", compared
        /// case-insensitively with the current culture. Every failure, including an unknown caller,
        /// is caught, logged and recorded as warning 25020 with the exception text, and null is
        /// returned.
        /// </summary>
        public VersandeinheitMainContainer GotoVersandeinheit(VersandeinheitMainContainer versandeinheitMain, string aufrufer, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                Errors.Clear();

                if (!string.Equals(aufrufer, "KommissionierungIn", StringComparison.CurrentCultureIgnoreCase) && !string.Equals(aufrufer, "KommissionierungOut", StringComparison.CurrentCultureIgnoreCase))
                {
                    throw new NotImplementedException("Der Aufrufer '" + aufrufer + "' wird nicht untersützt.");
                }
                else
                {
                    // Decides which side's selection is read: true for "KommissionierungIn", false
                    // for "KommissionierungOut". Only the first selected item is used.
                    bool forIn = string.Equals(aufrufer, "KommissionierungIn", StringComparison.CurrentCultureIgnoreCase);
                    VersandeinheitKommissionierungInOutItem kiItem = VersandeinheitHelper.GetSelectedKommissionierungInOutItems(versandeinheitMain, forIn).FirstOrDefault();
                    if (kiItem == null)
                        throw new OfficeLineException("Keine Versandeinheit ausgewählt.");

                    long versandeinheit = kiItem.Versandeinheit;
                    short belegjahr = kiItem.Belegjahr;
                    // A zero in either field rejects the item; for example unit 1234 with
                    // Belegjahr 0 ends up as warning 25020 and a null result.
                    if (versandeinheit == 0 || belegjahr == 0)
                    {
                        throw new OfficeLineException(25020, "Versandeinheit und/oder Belegjahr ist leer.");
                    }

                    // Passing true clears Errors again before loading, so only messages from the
                    // load itself remain.
                    VersandeinheitMainContainer ret = GetVersandeinheit(versandeinheit, belegjahr, true);
                    return ret;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                Errors.AppendWarning(25020, ex.Message);

                return null;
            }
        }

        /// <summary>
        /// Returns false when a position is invalid or Errors holds errors, and true after a
        /// successful save or when there was nothing to save. Exceptions are logged, appended to
        /// Errors and rethrown, and a transaction opened here is rolled back in finally unless it
        /// was committed.
        /// </summary>
        public bool Save(VersandeinheitMainContainer versandeinheitMain, VersandeinheitMainDataContainer mainDataContainer, bool useOwnTrans, out string focusUuid)
        {
            focusUuid = string.Empty;
            bool ownTransIsRunning = false;
            bool dbWasUpdated = false;
            bool someThingWasInValid = false;

            // Checked before the try block, so this exception reaches the caller without being
            // logged or added to Errors; negative values are rejected as well as zero.
            if (versandeinheitMain.Versandeinheit <= 0 || versandeinheitMain.Belegjahr <= 0)
            {
                throw new OfficeLineException(25020,
                        "Versandeinheit und/oder Belegjahr ist leer.");
            }

            try
            {
                Errors.Clear();

                if (_palManager == null)
                    CreatePalettenManager(true);

                // The pallet master is read before any own transaction starts, using whatever
                // connection and transaction the main device currently holds.
                PaletteItem paletteStamm = PalManager.GetPaletteStamm(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id,
                                                                    versandeinheitMain.Versandeinheit, versandeinheitMain.Belegjahr);

                // With useOwnTrans false the caller's transaction is used, and this method neither
                // commits nor rolls back.
                if (useOwnTrans)
                {
                    _mandant.MainDevice.GenericConnection.BeginTransaction();
                    ownTransIsRunning = true;
                }

                // A missing master is created with the current time and counts as a change, so the
                // PalettenManager runs even if the UI changed nothing.
                if(paletteStamm == null)
                {
                    paletteStamm = PalManager.GetNewPalette(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id,
                                                            DateTime.Now, versandeinheitMain.Versandeinheit, versandeinheitMain.Belegjahr,
                                                            null, 0, null);
                    dbWasUpdated = true;
                }

                // Stops at the first invalid position: the flag is checked at the top of the next
                // pass, so at most one validation error is added per call.
                foreach (VersandeinheitPositionContainer posContainer in versandeinheitMain.Positionen)
                {
                    if (someThingWasInValid)
                        break;

                    // Any non-zero IsDeleted value marks a position as deleted; a bag without the
                    // parameter means not deleted. Deleted positions are not validated because
                    // they are emptied below.
                    if(posContainer.Bag.ExistParameter("IsDeleted") && posContainer.Bag.ShortValues["IsDeleted"] != 0)
                        continue;

                    var posMain = VersandeinheitHelper.PositionContainerToMengenPosition(Mandant, posContainer);
                    if (!ValidateMengenPosition(posMain))
                        someThingWasInValid = true;
                }

                // CopyValuesFromUi receives the shared Errors and reports through its result
                // whether it changed anything.
                if(!someThingWasInValid)
                    if (VersandeinheitHelper.CopyValuesFromUi(_mandant, versandeinheitMain, mainDataContainer, paletteStamm, PalManager, Errors))
                        dbWasUpdated = true;

                if (!someThingWasInValid)
                {
					// Positionen löschen, wenn markiert:
					try
					{
						foreach (VersandeinheitPositionContainer posContainer in versandeinheitMain.Positionen)
						{
							if (posContainer.Bag.ExistParameter("IsDeleted") && posContainer.Bag.ShortValues["IsDeleted"] != 0)
							{
								// Without a CollectionKey the key is built as
								// Versandeinheit:Belegjahr:StID and compared against the
								// CollectionKey of every pallet position, nested ones included.
								string posKey = posContainer.CollectionKey;
								if (string.IsNullOrWhiteSpace(posKey))
									posKey = $"{posContainer.Versandeinheit}:{posContainer.Belegjahr}:{posContainer.StID}";

								var palettePosToDelete = paletteStamm.Positionen.ToFlatList().FirstOrDefault(p => p.CollectionKey == posKey);
								if (palettePosToDelete != null)
								{
									// A position is deleted by giving it an empty
									// MengePositionItem rather than removing it from the
									// collection; a key with no match is skipped without a
									// message.
									palettePosToDelete.SetMenge(new MengePositionItem());
									dbWasUpdated = true;
								}
							}
						}
					}
					catch (Exception ex)
					{
						// The error is recorded here and rethrown; the outer catch then appends
						// the exception as well and finally rolls back an own transaction.
						string txt = $"Versandeinheit '{versandeinheitMain.VersandeinheitFormatiert}' Position löschen: {ex.Message}";
						TraceLog.Logger.Error(txt);
						Errors.AppendError(25020, txt);
						throw;
					}
				}

                if (!someThingWasInValid)
                {
                    if (dbWasUpdated == true)
                    {
                        string txt = $"Versandeinheit '{versandeinheitMain.VersandeinheitFormatiert}': speichern ...";
                        TraceLog.Logger.Information(txt);

                        // Prepare must precede Execute, and Execute runs on the same connection
                        // and transaction used to read the master.
                        PalManager.Prepare();
                        PalManager.Execute(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());
                        // Errors from the PalettenManager are copied into Errors, which makes the
                        // check below return false.
                        if (PalManager.Errors.Any())
                            PalManager.Errors.CopyTo(Errors);
                        else
                        {
                            txt = $"Versandeinheit '{versandeinheitMain.VersandeinheitFormatiert}': gespeichert.";
                            TraceLog.Logger.Information(txt);
                        }
                    }
                    else
                    {
                        // No change is only a note, not a failure: the method goes on to commit
                        // and returns true.
                        string txt = $"Versandeinheit '{versandeinheitMain.VersandeinheitFormatiert}': keine Änderungen vorhanden.";
                        TraceLog.Logger.Information(txt);
                        InfoMessageList.Add(txt);
                    }
                }

				// Returning here leaves ownTransIsRunning set, so finally rolls back everything
				// done in this call.
				if (someThingWasInValid || (Errors.NumberOfErrors > 0))
                    return false;

                if (ownTransIsRunning)
                {
                    // A pending rollback means the transaction was already marked as failed; the
                    // exception goes through the catch, and finally still rolls back.
                    if (_mandant.MainDevice.GenericConnection.PendingRollback)
                        throw new OfficeLineException(25020, "Transaktion wurde verworfen. (PendingRollback)");

                    _mandant.MainDevice.GenericConnection.CommitTransaction();
                    // Reset right after the commit so finally does not roll back the committed
                    // work.
                    ownTransIsRunning = false;
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                Errors.AppendException(ex);
                throw;
            }
            finally
            {
                // Runs on every early return and exception and only undoes a transaction this
                // method opened.
                if (ownTransIsRunning)
                {
                    _mandant.MainDevice.GenericConnection.RollbackTransaction();
                    ownTransIsRunning = false;
                }
            }
        }


        /// <summary>
        /// Works only on the in-memory position and its data container. Errors is not cleared here,
        /// so errors left from an earlier call make it return false at once.
        /// </summary>
        public bool SaveMengenPosition(VersandeinheitMengenPosition mengenPosition, VersandeinheitMengenPositionDataContainer mengenPositionDataContainer, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                if (Errors.NumberOfErrors > 0)
                    return false;

                if (!ValidateMengenPosition(mengenPosition))
                    return false;

                //using entities und ctx.Trackings geht nicht, weil wir nur im UI speichern (lokal)
                string mengenPositionJsonResult = mengenPosition.MengenPositionJsonResult;

                string escapedValue = ErfassungsHelper.MaskiereText(string.Empty, true);
                string orgVal = mengenPosition.MengenPositionJson;
                // Both JSON properties are set to null before serializing so the snapshot does not
                // contain earlier JSON strings; MengenPositionJson is restored and the new
                // snapshot becomes MengenPositionJsonResult.
                mengenPosition.MengenPositionJson = null;
                mengenPosition.MengenPositionJsonResult = null;
                string resultValue = JsonConvert.SerializeObject(mengenPosition);
                mengenPosition.MengenPositionJsonResult = resultValue;
                mengenPosition.MengenPositionJson = orgVal;

                // The flag is set before the fill so all three values reach the container
                // together.
                mengenPosition.DialogGespeichert = true;

                mengenPositionDataContainer.Fill("MengenPositionJson", mengenPosition.MengenPositionJson);
                mengenPositionDataContainer.Fill("MengenPositionJsonResult", mengenPosition.MengenPositionJsonResult);
                mengenPositionDataContainer.Fill("DialogGespeichert", mengenPosition.DialogGespeichert);

                if (Errors.NumberOfErrors > 0)
                    return false;

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                Errors.AppendException(ex);
                throw;
            }
        }



        /// <summary>
        /// Runs the checks in a fixed order and stops at the first failure, adding exactly one
        /// error 25020 and returning false. Exceptions are logged, appended and rethrown.
        /// </summary>
        private bool ValidateMengenPosition(VersandeinheitMengenPosition mengenPosition)
        {
            try
            {
                bool ret = false;

                // If either the base quantity or the TU quantity is zero, all three quantities
                // must be zero. A null TU count does not enter this branch when the base quantity
                // is non-zero, but then fails the next check, because 0 times the conversion
                // factor differs from the base quantity.
                if (mengenPosition.MengeBasis == 0 || mengenPosition.MengeHandelseinheiten == 0)
                {
                    if(mengenPosition.MengeBasis != 0)
                    {
                        Errors.AppendError(25020, "Basismenge ist nicht 0");
                        return false;
                    }
                    else if (mengenPosition.MengeHandelseinheiten.GetValueOrDefault() != 0)
                    {
                        Errors.AppendError(25020, "Menge Handelseinheiten (TU) ist nicht 0");
                        return false;
                    }
                    else if (mengenPosition.MengeVerbrauchereinheiten.GetValueOrDefault() != 0)
                    {
                        Errors.AppendError(25020, "Menge Verbrauchereinheiten (CU) ist nicht 0");
                        return false;
                    }
                }

                // Null values count as 0. For example, 3 TU with a conversion factor of 12 require
                // a base quantity of 36, and an all-zero position passes because 0 equals 0.
                decimal expectedMenge = mengenPosition.MengeHandelseinheiten.GetValueOrDefault() * mengenPosition.MengeHandelseinheitUmrechnung.GetValueOrDefault();
                if (mengenPosition.MengeBasis != expectedMenge)
                {
                    Errors.AppendError(25020, 
                        string.Format("Menge Handelseinheiten ({0}) entspricht nicht der Basismenge ({1})", mengenPosition.MengeHandelseinheiten.GetValueOrDefault(), mengenPosition.MengeBasis));
                    return false;
                }

                decimal expectedVerbrauchereinheiten = mengenPosition.MengeHandelseinheiten.GetValueOrDefault() * mengenPosition.MengeVerbrauchereinheitenJeHandelseinheit.GetValueOrDefault();
                // Checked only when a CU quantity type is set; for example, 3 TU with 4 CU per TU
                // require a CU quantity of 12.
                if (mengenPosition.MengeartVerbrauchereinheit.HasValue && mengenPosition.MengeVerbrauchereinheiten.GetValueOrDefault() != expectedVerbrauchereinheiten)
                {
                    Errors.AppendError(25020,
                        string.Format("Menge Verbrauchereinheiten ({0}) entspricht nicht der Menge Handelseinheiten ({1})", mengenPosition.MengeVerbrauchereinheiten.GetValueOrDefault(), mengenPosition.MengeHandelseinheiten.GetValueOrDefault()));
                    return false;
                }

                if (mengenPosition.MitChargen)
                {
                    // The batch quantities must add up exactly to the base quantity, for example
                    // 20 + 16 for a base quantity of 36.
                    decimal chrgMenge = mengenPosition.Chargen.Sum(p => p.Menge);
                    if (chrgMenge != mengenPosition.MengeBasis)
                    {
                        Errors.AppendError(25020,
                            string.Format("Summe der Chargen ({0}) entspricht nicht der Basismenge ({1})", chrgMenge, mengenPosition.MengeBasis));
                        return false;
                    }
                }

                if (mengenPosition.MitSeriennummern)
                {
                    // Blank serial numbers are not counted, so a base quantity of 5 needs five
                    // filled-in entries.
                    decimal serienNrCount = mengenPosition.Seriennummern.Count(p => !string.IsNullOrWhiteSpace(p.Seriennummer));
                    if (serienNrCount != mengenPosition.MengeBasis)
                    {
                        Errors.AppendError(25020,
                            string.Format("Anzahl der Seriennummern ({0}) entspricht nicht der Basismenge ({1})", serienNrCount, mengenPosition.MengeBasis));
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                Errors.AppendException(ex);
                throw;
            }
        }

        #endregion


        #region private Methoden

        /// <summary>
        /// Erzeugt das PaletteManager-Objekt, wenn noch nicht geschehen.
        /// </summary>
        internal void CreatePalettenManager(bool silent)
        {
            // Every call builds a new PalettenManager and replaces any earlier one; it is
            // configured so that pallet quantities can be changed, warnings are not ignored,
            // storage locations are updated and no split is done.
            BehaviorConfig bhc = new BehaviorConfig
            {
                IgnoreWarnungen = false,
                IstMengePalettenAenderbar = true,
                PalettenLagerplatzAktualizieren = true,
                WithSplit = false 
            };

            if (silent)
            {
                bhc.IgnoreWarnungen = false;
            }

            // Changes made through this manager are tracked as VersandeinheitBearbeitet with the
            // source text "Versandeinheit-Stammdaten".
            var palManager = new PalettenManager(_mandant, bhc, MitarbeiterNummer,
                                                    TrackingEventType.VersandeinheitBearbeitet,
                                                    "Versandeinheit-Stammdaten");

            _palManager = palManager;
        }

        #endregion


        #region Dispose-Methoden

        /// <summary>
        /// Only drops references and empties the collections; the Errors property creates a new
        /// empty collection on its next access, while InfoMessageList then returns null.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposedValue)
            {
                if (disposing)
                {
                    _mandant = null;
                    _errors?.Clear();
                    _errors = null;
                    _infoMessageList?.Clear();
                    _infoMessageList = null;
                    _palManager = null;
                }
                _disposedValue = true;
            }
        }

        /// <summary>
        /// Disposes managed state through the virtual overload so derived classes can add their own
        /// cleanup.
        /// </summary>
        public void Dispose()
        {
            Dispose(disposing: true);
        }

        #endregion
    }
}
