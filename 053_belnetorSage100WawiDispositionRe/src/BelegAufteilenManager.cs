/*
 * Splits the quantity of one disposition list entry into several dated portions and turns them
 * into purchase documents or disposition batch entries. GetItem loads the entry named by the
 * container's RecordId, checks it and builds an editable container with one position. The
 * AfterInput, AfterUpdate and Delete methods recalculate or remove the positions the user marked
 * through the IsSelected flag. Prepare then writes one copied entry per position with a positive
 * base quantity, lowers the original entry by the split-off amount and keeps the copies in a list.
 * Execute needs that list and runs the order or batch build engine once per copy or once for all
 * copies, depending on the delivery date mode. All data calls share the Mandant's connection and
 * transaction taken in the constructor, and failures are collected in Errors.
 */
using System;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.DataSets;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Wawi.RealTimeData;
using Renlarex.OfficeLine.Wawi.Shared.RealTimeData;
using Renlarex.OfficeLine.Wawi.Shared.Modules;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Disposition;
using DispoKonstanten = belnetor.Sage100.Wawi.Disposition.DispoKonstanten;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Disposition.Helpers;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData
{
    /// <summary>
    /// Implementierung der Geschäftlogik zum Aufteilen der Menge und Anlegen von Einkaufsbelegen.
    /// Aufsetzend auf einzelnen dasb-Datensätzen kann z. B. Dispostapeleinträge angelegt werden.
    /// </summary>
    public class BelegAufteilenManager
    {
        /// <summary>
        /// Source of the connection, the transaction, the connection id, the Mandant id and the
        /// context the build engines are initialised with.
        /// </summary>
        Renlarex.OfficeLine.Engine.Mandant _mandant = null;
        IDbConnection _connection = null;
        IDbTransaction _transaction = null;
        /// <summary>
        /// Connection id that the copies written in Prepare are tagged with. In BelegLiefertermin
        /// mode it is raised after each copy so that every copy gets its own value, and the build
        /// engines are given this id.
        /// </summary>
        int _connId = 0;
        /// <summary>
        /// Sum of DisponierenResults over all engine runs; it is only ever increased after
        /// construction.
        /// </summary>
        int _anzahlBelege = 0;
        /// <summary>
        /// Session id of the most recent engine run, which is also passed into the next run's
        /// Execute.
        /// </summary>
        int _sessionId = 0;

        /// <summary>
        /// Caller's input: RecordId of the entry to split, its positions and the options Execute
        /// works with.
        /// </summary>
        DataContainers.BelegAufteilenDataContainer _dataContainer = null;
        /// <summary>
        /// Original entry; Prepare replaces it with a fresh read and reduces it there by the
        /// split-off quantity.
        /// </summary>
        DisArtikelStatistikBenutzer _dispoItem;
        /// <summary>
        /// Copies created by Prepare that Execute processes. The list is empty until Prepare has
        /// produced copies, and while it is empty Execute returns at once.
        /// </summary>
        List<DisArtikelStatistikBenutzer> _tmpDispoItems;
        /// <summary>
        /// Sammeln von Fehlern in diesem ApplicationState, der von InfoList überwacht wird. 
        /// </summary>
        private Renlarex.OfficeLine.Shared.ApplicationStateInfo _errors = null;
        /// <summary>
        /// Anzahl der erzeugten Belege
        /// </summary>
        public int AnzahlBelege
        {
            get { return _anzahlBelege; }
        }
        /// <summary>
        /// Session-Id der erzeugten Belege (immer jeweils einer/die zugehörige
        /// </summary>
        public int SessionId
        {
            get { return _sessionId; }
        }
        /// <summary>
        /// Sammeln von Fehlern in diesem ApplicationState, der von InfoList überwacht wird. 
        /// </summary>
        public Renlarex.OfficeLine.Shared.ApplicationStateInfo Errors
        {
            get { return _errors; }
        }

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="dataContainer"></param>
        public BelegAufteilenManager(Mandant mandant, DataContainers.BelegAufteilenDataContainer dataContainer)
        {
            _mandant = mandant;
            // Connection and transaction are captured once, so the data calls in this class all
            // join the same transaction.
            _connection = _mandant.MainDevice.RealConnection();
            _transaction = _mandant.MainDevice.RealTransaction();
            _connId = _mandant.MultiUserServiceMain.ConnectionId;
            _sessionId = 0;
            _anzahlBelege = 0;
            _dataContainer = dataContainer;
            _dispoItem = new DisArtikelStatistikBenutzer();
            _tmpDispoItems = new List<DisArtikelStatistikBenutzer>();
            // Errors starts empty; the later steps add to it instead of returning failure codes.
            _errors = new ApplicationStateInfo();
        }

        /// <summary>
        /// Einen Datensatz aus einem Eintrag aus disArtikelStatistikBenutzer
        /// laden und anschließend als Datensatz zur weiteren Bearbeitung zurückliefern.
        /// </summary>
        /// <returns></returns>
        public DataContainers.BelegAufteilenDataContainer GetItem()
        {
            try
            {
                #region Dispoliste-Eintrag einlesen und prüfen

                // The entry is read by the RecordId from the constructor's container. A missing
                // entry yields an error and an empty container, not null.
                DisArtikelStatistikBenutzer dasbItem = DisArtikelStatistikBenutzerData.Get(_connection, _transaction, _dataContainer.RecordId);
                if (dasbItem == null)
                {
                    _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = "Es konnte kein Dispositionseintrag gefunden werden. Aktualisieren Sie die Dispositionsliste.", Source = "BelegAufteilenManager" });
                    return new DataContainers.BelegAufteilenDataContainer();
                }

                // Validate needs a supplier and a valid delivery date. It returns false whenever
                // Errors holds any entry, and in that case an empty container is returned.
                if (!Validate(dasbItem)) return new DataContainers.BelegAufteilenDataContainer();

                #endregion

                #region Daten vervollständigen

                DisArtikelStatistik dasItem = DisArtikelStatistikData.Get(_connection, _transaction, _mandant.Id, dasbItem.Artikelnummer, dasbItem.AuspraegungID, dasbItem.Standort);
                // The article record supplies the matchcode, the characteristic text and the base
                // decimal places.
                DisArtikel daItem = DisArtikelData.Get(_connection, _transaction, _mandant.Id, dasbItem.Artikelnummer, dasbItem.AuspraegungID);

                // DisponierenEK divides the quantity by the purchase conversion factor and uses 1
                // when that factor is missing or 0, e.g. 120 with factor 12 gives 10, and with no
                // factor it gives 120. UmrechnungsfaktorEK itself keeps 0 here. UuidValue reuses
                // the caller's value when it is not blank, and KeyValue joins article,
                // characteristic, supplier and site with '::'.
                DataContainers.BelegAufteilenDataContainer dc = new DataContainers.BelegAufteilenDataContainer()
                {
                    Standort = dasbItem.Standort,
                    Artikelnummer = dasbItem.Artikelnummer,
                    ArtikelMatchcode = string.Format("{0} | {1}", dasbItem.Artikelnummer, daItem.Matchcode),
                    AuspraegungID = dasbItem.AuspraegungID,
                    AuspraegungText = daItem.AuspraegungText,
                    Lieferant = dasbItem.Lieferant,
                    LieferantMatchcode = string.Format("{0} | {1}", dasbItem.Lieferant, dasbItem.LieferantMatchcode),
                    Disponieren = (dasbItem.Disponieren ?? 0),
                    DisponierenEK = (dasbItem.Disponieren ?? 0) / ((dasbItem.UmrechnungsfaktorEK ?? 0) == 0 ? 1 : dasbItem.UmrechnungsfaktorEK.Value),
                    UmrechnungsfaktorEK = (dasbItem.UmrechnungsfaktorEK ?? 0),
                    Mindestbestellmenge = (dasbItem.MindestestellmengeBasisME ?? 0),
                    Gebindemenge = (dasbItem.GebindeBasisME ?? 0),
                    DezimalstellenBasis = daItem.DezimalstellenBasis,
                    Erfassungsart = _dataContainer.Erfassungsart,
                    RecordId = _dataContainer.RecordId,
                    Benutzer = _dataContainer.Benutzer,
                    UuidValue = string.IsNullOrWhiteSpace(_dataContainer.UuidValue) ? Guid.NewGuid().ToString() : _dataContainer.UuidValue,
                    KeyValue = string.Format("{0}::{1}::{2}::{3}", dasbItem.Artikelnummer, dasbItem.AuspraegungID, dasbItem.Lieferant, dasbItem.Standort)
                };

                // Purchase decimal places come from the article-supplier record when one exists;
                // otherwise DezimalstellenEK keeps the container's default.
                ArtikelLieferantItem artikelLFItem = _mandant.MainDevice.Entities.ArtikelLieferant.GetItem(dasbItem.Lieferant, dasbItem.Artikelnummer, _mandant.Id, dasbItem.AuspraegungID);
                if (artikelLFItem != null)
                    dc.DezimalstellenEK = artikelLFItem.DezimalstellenEKValue;

                #endregion

                #region Positionseintrag erzeugen

                // The single starting position carries the whole quantity on the entry's delivery
                // date. Unlike the header, its conversion factor is never 0. A missing date
                // becomes DateTime's default value, and KeyValue is that date as text.
                DataContainers.BelegAufteilenPosDataContainer posDc = new DataContainers.BelegAufteilenPosDataContainer()
                {
                    Liefertermin = dasbItem.Liefertermin ?? new DateTime(),
                    MengeBasis = (dasbItem.Disponieren ?? 0),
                    MengeEK = (dasbItem.Disponieren ?? 0) / ((dasbItem.UmrechnungsfaktorEK ?? 0) == 0 ? 1 : dasbItem.UmrechnungsfaktorEK.Value),
                    UmrechnungsfaktorEK = ((dasbItem.UmrechnungsfaktorEK ?? 0) == 0 ? 1 : dasbItem.UmrechnungsfaktorEK.Value),
                    Mindestbestellmenge = (dasbItem.MindestestellmengeBasisME ?? 0),
                    Gebindemenge = (dasbItem.GebindeBasisME ?? 0),
                    DezimalstellenBasis = daItem.DezimalstellenBasis,
                    DezimalstellenEK = dc.DezimalstellenEK,
                    UuidValue = Guid.NewGuid().ToString(),
                    KeyValue = string.Format("{0}", dasbItem.Liefertermin ?? new DateTime())
                };
                // A quantity below the minimum order quantity is raised to it, e.g. 30 with a
                // minimum of 50 becomes 50, and MengeEK becomes 50/12 with factor 12. When
                // UmrechnungsfaktorVPEK is set, the base quantity is also rounded up to its next
                // multiple, e.g. 50 with 12 gives ceil(4.17)*12 = 60.
                if (posDc.MengeBasis < posDc.Mindestbestellmenge)
                {
                    posDc.MengeBasis = posDc.Mindestbestellmenge;
                    posDc.MengeEK = posDc.MengeBasis / posDc.UmrechnungsfaktorEK;
                    if (posDc.UmrechnungsfaktorVPEK != 0)
                    {
                        posDc.MengeBasis = Math.Ceiling(posDc.MengeBasis / posDc.UmrechnungsfaktorVPEK) * posDc.UmrechnungsfaktorVPEK;
                        posDc.MengeEK = posDc.MengeBasis / posDc.UmrechnungsfaktorEK;
                    }
                }

                dc.Positionen = new DataContainerSet<DataContainers.BelegAufteilenPosDataContainer>();
                dc.Positionen.Add(posDc);

                #endregion

                return dc;
            }
            catch (Exception ex)
            {
                // Unexpected failures are recorded in Errors and logged, then rethrown to the
                // caller.
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = ex.Message, Source = "BelegAufteilenManager" });
                TraceLog.LogError("Fehler bei BelegAufteilenManager.GetItem: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Nach Eingabe des Liefertermins Umrechnungsfaktor und Dezimalstellen in die markierten Positionen übernehmen
        /// </summary>
        /// <param name="bo"></param>
        public void AfterInputLiefertermin(DataContainers.BelegAufteilenDataContainer bo)
        {
            try
            {
                // Only positions whose IsSelected bag value is non-zero are changed. A header
                // conversion factor of 0 is turned into 1 before it is copied, together with both
                // decimal settings.
                foreach (DataContainers.BelegAufteilenPosDataContainer p in bo.Positionen)
                {
                    if (p.Bag.ShortValues["IsSelected"] != 0)
                    {
                        if (bo.UmrechnungsfaktorEK == 0) bo.UmrechnungsfaktorEK = 1;
                        p.UmrechnungsfaktorEK = bo.UmrechnungsfaktorEK;
                        p.DezimalstellenBasis = bo.DezimalstellenBasis;
                        p.DezimalstellenEK = bo.DezimalstellenEK;
                    }
                }
            }
            catch (Exception ex)
            {
                // The error source names the input field, while other methods use
                // 'BelegAufteilenManager'.
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = ex.Message, Source = "Liefertermin" });
                TraceLog.LogError("Fehler bei BelegAufteilenManager.AfterInputLiefertermin: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Nach Änderung der Basismenge die EK-Menge der markierten Positionen neu berechnen
        /// </summary>
        /// <param name="bo"></param>
        public void AfterUpdatePosMengeBasis(DataContainers.BelegAufteilenDataContainer bo)
        {
            try
            {
                foreach (DataContainers.BelegAufteilenPosDataContainer p in bo.Positionen)
                {
                    if (p.Bag.ShortValues["IsSelected"] != 0)
                    {
                        // The factor falls back from the position to the header and then to 1, so
                        // the division below never divides by 0.
                        if (p.UmrechnungsfaktorEK == 0) p.UmrechnungsfaktorEK = bo.UmrechnungsfaktorEK;
                        if (p.UmrechnungsfaktorEK == 0) p.UmrechnungsfaktorEK = 1;
                        // Purchase quantity follows from the base quantity, e.g. 25 with factor 12
                        // gives about 2.083. With UmrechnungsfaktorVPEK 10, the base is rounded up
                        // to 30 and MengeEK becomes 2.5.
                        p.MengeEK = p.MengeBasis / p.UmrechnungsfaktorEK;
                        if (p.UmrechnungsfaktorVPEK != 0)
                        {
                            p.MengeBasis = Math.Ceiling(p.MengeBasis / p.UmrechnungsfaktorVPEK) * p.UmrechnungsfaktorVPEK;
                            p.MengeEK = p.MengeBasis / p.UmrechnungsfaktorEK;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = ex.Message, Source = "MengeBasis" });
                TraceLog.LogError("Fehler bei BelegAufteilenManager.AfterUpdatePosMengeBasis: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Nach Änderung der EK-Menge die Basismenge der markierten Positionen neu berechnen
        /// </summary>
        /// <param name="bo"></param>
        public void AfterUpdatePosMengeEK(DataContainers.BelegAufteilenDataContainer bo)
        {
            try
            {
                foreach (DataContainers.BelegAufteilenPosDataContainer p in bo.Positionen)
                {
                    if (p.Bag.ShortValues["IsSelected"] != 0)
                    {
                        // Same factor fallback as when the base quantity changes.
                        if (p.UmrechnungsfaktorEK == 0) p.UmrechnungsfaktorEK = bo.UmrechnungsfaktorEK;
                        if (p.UmrechnungsfaktorEK == 0) p.UmrechnungsfaktorEK = 1;
                        // Base quantity follows from the purchase quantity, e.g. 3 × 12 = 36. With
                        // UmrechnungsfaktorVPEK 10 it is rounded up to 40 and MengeEK is
                        // recomputed as 40/12, about 3.333, so the entered purchase quantity can
                        // change.
                        p.MengeBasis = p.MengeEK * p.UmrechnungsfaktorEK;
                        if (p.UmrechnungsfaktorVPEK != 0)
                        {
                            p.MengeBasis = Math.Ceiling(p.MengeBasis / p.UmrechnungsfaktorVPEK) * p.UmrechnungsfaktorVPEK;
                            p.MengeEK = p.MengeBasis / p.UmrechnungsfaktorEK;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = ex.Message, Source = "MengeEK" });
                TraceLog.LogError("Fehler bei BelegAufteilenManager.AfterUpdatePosMengeEK: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Markierte Positionen entfernen
        /// </summary>
        /// <param name="bo"></param>
        public void DeletePositionen(DataContainers.BelegAufteilenDataContainer bo)
        {
            try
            {
                // The selection is copied into a list first, so Positions is not modified while
                // the Where query is still enumerating it.
                var selected = bo.Positionen.Where(p => p.Bag.ShortValues["IsSelected"] != 0).ToList();
                foreach (DataContainers.BelegAufteilenPosDataContainer pos in selected)
                {
                    bo.Positionen.Remove(pos);
                }
            }
            catch (Exception ex)
            {
                // Failures here are only logged; they are neither added to Errors nor rethrown.
                TraceLog.LogError("Fehler bei BelegAufteilenManager.DeletePositionen: " + ex.Message);
            }
        }

        /// <summary>
        /// Auspräparieren Datensatzes 
        /// 1. Daten des Datensatzes übernehmen
        /// 2. Restmenge der Position anpassen, die am meisten zur aufzuteilenden Menge beiträgt
        /// 3. Gemäß der im Datencontainer angegebenen Positionsdaten einen neuen Datensatz anlegen.
        /// </summary>
        public void Prepare()
        {
            try
            {
                // Without positions nothing is written, and _tmpDispoItems keeps its previous
                // content.
                if (!_dataContainer.Positionen.Any()) return;

                // ResetGeaendert clears the changed marker before any copy is written;
                // SetGeaendert at the end marks the original entry again.
                DisArtikelStatistikBenutzerData.ResetGeaendert(_connection, _transaction, (int)_mandant.Id, _mandant.Id, _dataContainer.Benutzer);

                // The original entry is re-read, so the copies start from its stored state and not
                // from the instance created in the constructor.
                _dispoItem = DisArtikelStatistikBenutzerData.Get(_connection, _transaction, _dataContainer.RecordId);
                _tmpDispoItems = new List<DisArtikelStatistikBenutzer>();

                // Positions with a base quantity of 0 or less produce no copy.
                foreach (var p in _dataContainer.Positionen.Where(p => p.MengeBasis > 0))
                {
                    // Each copy is cloned from the original, gets RecordId 0 before Insert, and
                    // takes the position's quantity and date plus the current _connId.
                    DisArtikelStatistikBenutzer newItem = _dispoItem.Clone();
                    newItem.RecordId = 0;
                    newItem.Disponieren = p.MengeBasis;
                    newItem.Liefertermin = p.Liefertermin;
                    newItem.Bearbeitet = true;
                    newItem.ConnId = _connId;

                    DisArtikelStatistikBenutzerData.Insert(_connection, _transaction, newItem);

                    // Bei Termin pro Beleg muss pro neuen Eintrag wieder eine neuer Connid erzeugt werden - wird in Execute benötigt
                    if (_dataContainer.LieferterminModus == Constants.MengenaufteilungLieferterminModus.BelegLiefertermin)
                    {
                        // The copy was stored with the current _connId, so the next copy gets the
                        // next value, e.g. connection ids c, c+1 and c+2 for three positions. The
                        // re-read uses newItem.ConnId, which still holds the stored value, to
                        // obtain the copy with its record id.
                        _connId++;
                        newItem = DisArtikelStatistikBenutzerData.Get(_connection, _transaction, _mandant.Id, newItem.Artikelnummer, newItem.AuspraegungID, newItem.Standort, newItem.ConnId, newItem.Benutzer);

                        _tmpDispoItems.Add(newItem);
                    }
                }
                // Bei Termin pro Position soll ein Beleg mit den neuen Einträgen erzeugt werden
                if (_dataContainer.LieferterminModus == Constants.MengenaufteilungLieferterminModus.PositionLiefertermin)
                {
                    // In PositionLiefertermin mode all copies share one _connId. They are read
                    // back together by that id, and the original entry is filtered out by its
                    // RecordId.
                    _tmpDispoItems = DisArtikelStatistikBenutzerData.Get(_connection, _transaction, _mandant.Id, _dispoItem.Artikelnummer, _dispoItem.AuspraegungID, _connId, _dispoItem.Benutzer).ToList();
                    _tmpDispoItems = _tmpDispoItems.Where(p => p.RecordId != _dispoItem.RecordId).ToList();
                }

                // The original keeps only the unsplit rest, e.g. 100 minus copies of 30 and 50
                // leaves 20. If the copies add up to more, the rest is clamped to 0.
                _dispoItem.Disponieren = _dispoItem.Disponieren - _tmpDispoItems.Sum(p => p.Disponieren);
                if (_dispoItem.Disponieren < 0) _dispoItem.Disponieren = 0;
                _dispoItem.Bearbeitet = true;

                // The rest is saved and re-marked in the same transaction as the inserted copies.
                DisArtikelStatistikBenutzerData.Save(_connection, _transaction, _dispoItem);

                DisArtikelStatistikBenutzerData.SetGeaendert(_connection, _transaction, _dispoItem.RecordId);
            }
            catch (Exception ex)
            {
                // Errors are recorded and logged but not rethrown, so callers have to check Errors
                // after Prepare.
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = ex.Message, Source = "BelegAufteilenManager" });
                TraceLog.LogError("Fehler bei BelegAufteilenManager.Prepare: " + ex.Message);
            }
        }

        /// <summary>
        /// Ausführen - Erzeugen der Belege oder Dispostapel-Einträge
        /// </summary>
        public void Execute()
        {
            try
            {
                // Prepare must have produced copies. Validate then checks every copy and stops
                // when Errors holds any entry, including entries from earlier steps.
                if (!_tmpDispoItems.Any()) return;
                if (!Validate()) return;

                int i = 0;
                var fehlgeschlagen = new List<DisArtikelStatistikBenutzer>();
                // In BelegLiefertermin mode each copy has its own connection id and is built on
                // its own. In PositionLiefertermin mode this loop only sets the changed marker on
                // each copy before the single run below.
                foreach (DisArtikelStatistikBenutzer dasb in _tmpDispoItems)
                {
                    i++;
                    DisArtikelStatistikBenutzerData.SetGeaendert(_connection, _transaction, dasb.RecordId);

                    if (_dataContainer.LieferterminModus == Constants.MengenaufteilungLieferterminModus.BelegLiefertermin)
                    {
                        // The build methods record errors instead of throwing, so comparing the
                        // error count before and after the run shows whether this copy failed.
                        int fehlerVorher = _errors.Count;
                        if (_dataContainer.Erfassungsart == (int)DispoKonstanten.ExecutionType.ErzeugeBelege)
                        {
                            ExecuteBelegeErzeugen(_dataContainer.Belegkennzeichen, _dataContainer.Belegdatum, _dataContainer.Belegjahr, dasb.ConnId);
                        }
                        else if (_dataContainer.Erfassungsart == (int)DispoKonstanten.ExecutionType.ErzeugeDispostapeleintraege)
                        {
                            string dispostapel = _dataContainer.Dispostapel;

                            // A blank batch name draws a new number through GetTan for each copy.
                            // A given name gets a running suffix per copy, e.g. 'Abc' becomes
                            // 'Abc_1', then 'Abc_2'.
                            if (string.IsNullOrWhiteSpace(dispostapel))
                                dispostapel = string.Format("{0}", _mandant.MainDevice.GetTan("abaDisStapelNummer", _mandant.Id));
                            else
                                dispostapel += string.Format("_{0}", i);

                            // The copy's own delivery date is used as the batch date; Validate has
                            // already required a date on every copy.
                            ExecuteDispostapelErzeugen(_dataContainer.Belegdatum, _dataContainer.Belegjahr, dasb.ConnId, dispostapel, _dataContainer.Standort, dasb.Liefertermin.Value, _dataContainer.GebindeFaktorBeruecksichtigen, _dataContainer.MindestBestellMengeBeruecksichtigen);
                        }
                        if (_errors.Count > fehlerVorher) fehlgeschlagen.Add(dasb);
                        // The changed marker is cleared again after each copy's run.
                        DisArtikelStatistikBenutzerData.ResetGeaendert(_connection, _transaction, dasb.RecordId);
                    }
                }

                // A single run covers all copies through the shared _connId. The batch gets one
                // name and uses Belegdatum as its date, not a delivery date.
                if (_dataContainer.LieferterminModus == Constants.MengenaufteilungLieferterminModus.PositionLiefertermin)
                {
                    if (_dataContainer.Erfassungsart == (int)DispoKonstanten.ExecutionType.ErzeugeBelege)
                    {
                        ExecuteBelegeErzeugen(_dataContainer.Belegkennzeichen, _dataContainer.Belegdatum, _dataContainer.Belegjahr, _connId);
                    }
                    else if (_dataContainer.Erfassungsart == (int)DispoKonstanten.ExecutionType.ErzeugeDispostapeleintraege)
                    {
                        string dispostapel = _dataContainer.Dispostapel;
                        if (string.IsNullOrWhiteSpace(dispostapel))
                            dispostapel = string.Format("{0}", _mandant.MainDevice.GetTan("abaDisStapelNummer", _mandant.Id));

                        ExecuteDispostapelErzeugen(_dataContainer.Belegdatum, _dataContainer.Belegjahr, _connId, dispostapel, _dataContainer.Standort, _dataContainer.Belegdatum, _dataContainer.GebindeFaktorBeruecksichtigen, _dataContainer.MindestBestellMengeBeruecksichtigen);
                    }
                }

                // Erzeugte Einträge löschen, deren Beleg erzeugt wurde, da kopierter Eintrag vorhanden
                foreach (DisArtikelStatistikBenutzer dasb in _tmpDispoItems)
                {
                    // A copy is deleted only when its run succeeded. Failed copies in
                    // BelegLiefertermin mode stay, and in PositionLiefertermin mode any error at
                    // all keeps every copy.
                    if (fehlgeschlagen.Contains(dasb) || (_dataContainer.LieferterminModus == Constants.MengenaufteilungLieferterminModus.PositionLiefertermin && _errors.Count > 0)) continue;
                    DisArtikelStatistikBenutzerData.Delete(_connection, _transaction, _mandant.Id, dasb.RecordId);
                }
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = ex.Message, Source = "BelegAufteilenManager" });
                TraceLog.LogError("Fehler bei BelegAufteilenManager.Execute: " + ex.Message);
            }
        }

        /// <summary>
        /// Checks the Disposition license, then runs the order build engine over the entries tagged
        /// with connId, using the given document code and the 'Einkauf' form. Failures, including a
        /// failed license check, end up in Errors and are not thrown.
        /// </summary>
        private void ExecuteBelegeErzeugen(string belegkennzeichen, DateTime belegdatum, short belegjahr, int connId)
        {
            try
            {
                var appInfo = new ApplicationStateInfo();
                // A failed check throws with the collected license messages, or a generic text
                // when there are none; the catch below turns this into an Errors entry.
                if (!SecurityHelper.LicenseValid(_mandant, DispoKonstanten.Security.SecurityApps.Disposition, true, appInfo))
                {
                    if (appInfo.Any())
                        throw new ApplicationException(appInfo.GetDescriptionSummary());
                    else
                        throw new ApplicationException("Lizenzprüfung fehlgeschlagen.");
                }

                ParameterBag pb = new ParameterBag();
                pb.StringValues["Belegkennzeichen"] = belegkennzeichen;
                pb.StringValues["Formular"] = "Einkauf";

                BestellungBuildEngine be = new BestellungBuildEngine();
                be.Init(_mandant, connId, belegdatum, belegjahr);
                be.Prepare(pb);
                // The previous run's session id is passed in. Afterwards the result count is added
                // to AnzahlBelege, and SessionId becomes the first result's id, or 0 when there
                // are no results.
                be.Execute(_sessionId);
                // Engine errors are raised as one exception, so they reach Errors through the
                // catch and leave both counters unchanged.
                if (be.Errors.NumberOfErrors > 0) throw new ApplicationException("Bestellung erzeugen fehlgeschlagen. " + be.Errors.GetDescriptionSummary());

                _anzahlBelege += be.DisponierenResults.Count();
                _sessionId = be.DisponierenResults.Select(m => m.SessionId).FirstOrDefault();
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = ex.Message, Source = "BelegAufteilenManager" });
                TraceLog.LogError("Fehler bei BelegAufteilenManager.ExecuteBelegeErzeugen: " + ex.Message);
            }
        }

        /// <summary>
        /// Follows the same steps as ExecuteBelegeErzeugen but uses the batch build engine, which
        /// receives the batch name, site, date and two quantity flags.
        /// </summary>
        private void ExecuteDispostapelErzeugen(DateTime belegdatum, short belegjahr, int connId, string dispostapel, string standort, DateTime liefertermin, bool useGebindefaktor, bool useMindestbestellmenge)
        {
            try
            {
                var appInfo = new ApplicationStateInfo();
                if (!SecurityHelper.LicenseValid(_mandant, DispoKonstanten.Security.SecurityApps.Disposition, true, appInfo))
                {
                    if (appInfo.Any())
                        throw new ApplicationException(appInfo.GetDescriptionSummary());
                    else
                        throw new ApplicationException("Lizenzprüfung fehlgeschlagen.");
                }

                ParameterBag pb = new ParameterBag();
                pb.StringValues["Dispostapel"] = dispostapel;
                pb.StringValues["Standort"] = standort;
                pb.ObjectValues["Termin"] = liefertermin;
                // The flags are passed as short values: 1 for true, 0 for false.
                pb.ShortValues["GebindeFaktor"] = (short)(useGebindefaktor ? 1 : 0);
                pb.ShortValues["MindestBestellMenge"] = (short)(useMindestbestellmenge ? 1 : 0);

                DispoStapelBuildEngine be = new DispoStapelBuildEngine();
                be.Init(_mandant, connId, belegdatum, belegjahr);
                be.Prepare(pb);
                be.Execute(_sessionId);
                if (be.Errors.NumberOfErrors > 0) throw new ApplicationException("Dispostapel erzeugen fehlgeschlagen. " + be.Errors.GetDescriptionSummary());

                _anzahlBelege += be.DisponierenResults.Count();
                _sessionId = be.DisponierenResults.Select(m => m.SessionId).FirstOrDefault();
            }
            catch (Exception ex)
            {
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = ex.Message, Source = "BelegAufteilenManager" });
                TraceLog.LogError("Fehler bei BelegAufteilenManager.ExecuteDispostapelErzeugen: " + ex.Message);
            }
        }

        #region Validierung

        /// <summary>
        /// Every copy is checked. The result is false whenever Errors holds any entry, so errors
        /// from earlier steps also stop Execute.
        /// </summary>
        private bool Validate()
        {
            foreach (DisArtikelStatistikBenutzer dasbItem in _tmpDispoItems)
            {
                Validate(dasbItem);
            }
            if (_errors.Count > 0) return false; else return true;
        }

        /// <summary>
        /// A missing supplier and a missing or invalid delivery date each add an error with source
        /// 'Lieferant'. Both conditions are checked, so one entry can add two errors.
        /// </summary>
        private bool Validate(DisArtikelStatistikBenutzer dasbItem)
        {
            if (string.IsNullOrWhiteSpace(dasbItem.Lieferant))
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = "In einem Datensatz wurde kein Lieferant angegeben!", Source = "Lieferant" });

            if (!dasbItem.Liefertermin.HasValue || !DateTimeHelper.IsValidDate(dasbItem.Liefertermin))
                _errors.Add(new ApplicationStateInfoItem() { Number = 25020, Description = "In einem Datensatz wurde kein gültiger Liefertermin angegeben!", Source = "Lieferant" });

            if (_errors.Count > 0) return false; else return true;
        }
        #endregion
    }
}
