using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.Data;
using belnetor.Sage100.Wawi.KonsiLager.Entity;
using belnetor.Sage100.Wawi.KonsiLager.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Resources = belnetor.Sage100.Wawi.KonsiLager.Properties.Resources;


#region ReSharper
// ReSharper disable PossibleMultipleEnumeration
// ReSharper disable UnusedMember.Global
#endregion

namespace belnetor.Sage100.Wawi.KonsiLager.GarritixHandler
{
    /// <summary>
    /// Basisklasse für alle GARRITIX-Handler fürs Konsi-Lagerjournal.
    /// </summary>
    public abstract class KonsiGarritixHandlerBase : IKonsiGarritixHandlerEngine, IDisposable
    {
        /// <summary>
        /// Created only in Initialize; null before Initialize and after Dispose(true).
        /// </summary>
        private LagerFunctions _lagerFunctions;

        /// <inheritdoc />
        public List<LagerplatzBuchungContainer> Lagerbuchungen { get; set; } = [];
        #region see DeleteKonsiBelege

        /// <summary>
        /// IDs der zu löschenden Konsi-Lagerplatzbuchungen (eindeutig, sortiert).
        /// </summary>
        public List<int> LagerbuchungenIdListOld { get; } = [];
        /// <summary>
        /// IDs der Konsi-Lagerplatzbuchungen je Position/Stücklistenposition.
        /// </summary>
        public IDictionary<string, List<int>> LagerbuchungenIdByPosDictionary { get; } = new Dictionary<string, List<int>>();
        /// <summary>
        /// Konsi-Lagerplatzbuchungen je Position/Stücklistenposition.
        /// </summary>
        public IDictionary<string, List<LagerplatzBuchungContainer>> LagerbuchungenByPosDictionary { get; } = new Dictionary<string, List<LagerplatzBuchungContainer>>();
        #endregion

        /// <summary>
        /// Konstruktor to inherit in derived class.
        /// </summary>
        protected KonsiGarritixHandlerBase()
        {
            // Logs every construction, so derived constructors that chain here log twice when they
            // log as well.
            TraceLog.Logger.Information($"KonsiLager: Neue BuildEngine-Instanz ('{GetType().Name}')");
        }

        /// <summary>
        /// Mandant
        /// </summary>
        public Mandant Mandant { get; private set; }
        /// <summary>
        /// Message
        /// </summary>
        public Renlarex.OfficeLine.Wawi.Basic.Message Message { get; set; }
        #region Beleg- und Positionsinformationen

        /// <summary>
        /// Beleg
        /// </summary>
        public Beleg Beleg { get; private set; }
        /// <summary>
        /// Referenzbeleg
        /// </summary>
        public Beleg ReferenzBeleg { get; private set; }
        /// <summary>
        /// Fehlersammlung, die dem GARRITIX mit Execute() zurückgegeben wird.
        /// </summary>
        public ApplicationStateInfo Errors { get; internal set; }
        /// <summary>
        /// Wenn true, wird der GARRITIX nicht mehr mit UI-Dialogen (MessageBox) aufgerufen.
        /// </summary>
        public bool Silent { get; internal set; }
        #endregion

        #region GARRITIX-Funktionen

        /// <summary>
        /// Stellt fest, ob der jeweilige GARRITIX den Abbruch unterstützt.
        /// </summary>
        public bool GarritixSupportsCancel { get; private set; }
        /// <summary>
        /// Wenn der GARRITIX eine "Abbrechen"-Schaltfläche im Dialogfenster hat, und die Initialisierung dieser GARRITIX-Build-Klasse aufgrund verschiedener Einstellungen abgebrochen wird, dann soll dieses Flag auf true gesetzt werden.
        /// </summary>
        public bool Cancel { get; set; }
        #endregion

        #region Konsi-Lager: Lagerfunktionen
        /// <summary>
        /// LagerJob
        /// </summary>
        public LagerJob LagerJob { get; set; }
        /// <summary>
        /// LagerFunctions
        /// </summary>
        public LagerFunctions LagerFunctions => _lagerFunctions;
        /// <summary>
        /// Bewegungsart
        /// </summary>
        public string Lagerbewegungsart { get; private set; }
        /// <summary>
        /// Bewegungsartwirkung
        /// </summary>
        public short LagerbewegungsartWirkung { get; private set; }
        /// <summary>
        /// UmbuchungsRichtung
        /// </summary>
        public KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi UmbuchungsRichtung { get; private set; }
        /// <summary>
        /// Buchungsgrundlage
        /// </summary>
        public KonsiLagerKonstanten.ModesBelegGrundlageLagerbuchungKonsi Buchungsgrundlage { get; private set; }
        #endregion

        /// <summary>
        /// Initialisiert einen GARRITIX-Handler einmalig am Beginn eines Workflows. <br />
        /// </summary>
        /// <param name="man">Mandant.</param>
        /// <param name="beleg">Beleg für den der Workflow aufgerufen wird. Referenzbeleg je nach Workflow.</param>
        /// <param name="errors">Fehlersammlung, in die Fehler aus der Methode Execute kopiert werden. Darf nicht 'null' sein.</param>
        /// <param name="silent">False, wenn der Code in der Ausführung Dialoge ermöglichen darf.</param>
        /// <param name="garritixSupportsCancel">True, wenn der GARRITIX automatisch abbrechen darf.VORSICHT: das hat Folgen, die man kennen sollte.</param>
        public virtual void Initialize(Mandant man, Beleg beleg, ApplicationStateInfo errors, bool silent, bool garritixSupportsCancel)
        {
            // Each reference is checked before any state is set from it, so a null argument throws
            // before LagerFunctions is built.
            try
            {
                Mandant = man ?? throw new ArgumentNullException(nameof(man));

                #region Beleg und Positionen from Call
                Beleg = beleg ?? throw new ArgumentNullException(nameof(beleg));
                #endregion

                Errors = errors ?? throw new ArgumentNullException(nameof(errors));
                Silent = silent;
                GarritixSupportsCancel = garritixSupportsCancel;// gilt immer

                #region Konsi-Lager
                // LagerFunctions takes date and year from the Beleg, so it has to be created after
                // the Beleg has been checked for null.
                _lagerFunctions = new LagerFunctions(man, beleg.Belegdatum, beleg.Belegjahr);
                // Must run after Mandant is set, because the address lookup reads Mandant.
                ReadKonsiLagerFromAdresse(beleg);
                #endregion
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #region Vorbereitung

        /// <summary>
        /// Am Beginn der Vorbereitung (als erstes, außer Prüfung der Vorkonditionen)
        /// </summary>
        public virtual void Prepare()
        {
            try
            {
                // Earlier errors, warnings in silent mode, or a cancel already requested all skip
                // preparation entirely.
                if (Errors.NumberOfErrors > 0) return;
                if (Silent && Errors.NumberOfWarnings > 0) return;
                if (GarritixSupportsCancel && Cancel) return;

                Preparing();

                // Preparing may set Cancel; Prepared then does not run when the GARRITIX supports
                // cancelling.
                if (GarritixSupportsCancel && Cancel) return;

                Prepared();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
                Cancel = true;
                // When the GARRITIX supports cancelling, Cancel together with the recorded error is the
                // signal, so the exception is swallowed. Otherwise it is rethrown so the GARRITIX
                // stops.
                if (GarritixSupportsCancel) return;// wenn der Code weiter läuft, dann ist hier Schluss

                //Fehler an GARRITIX hinausleiten, wenn er noch nicht weiß, dass wir nicht weitermachen wollen
                throw;
            }
        }

        /// <summary>
        /// Am Beginn der Vorbereitung (als erstes, außer Prüfung der Vorkonditionen)
        /// </summary>
        protected virtual void Preparing()
        {
        }

        /// <summary>
        /// Konsi-Lager: Liest aus dem Adressstamm die Lagerbewegungsart.
        /// </summary>
        protected virtual void ReadKonsiLagerFromAdresse(Beleg beleg)
        {
            KonsiLagerAdresseItem konsiLagerAdresse = KonsiLagerAdresseData.Get(Mandant, beleg);
            if (konsiLagerAdresse == null)
            {
                // Without an address entry, UmbuchungsRichtung, Buchungsgrundlage and
                // LagerbewegungsartWirkung keep their earlier values.
                Lagerbewegungsart = default;
            }
            else
            {
                Lagerbewegungsart = konsiLagerAdresse.LagerBewegungsart;
                UmbuchungsRichtung = konsiLagerAdresse.LagerUmbRichtung ?? KonsiLagerKonstanten.ModesUmbuchungsrichtungKonsi.ModeUmbuchungsrichtungKeine;
            }

            // An empty or whitespace Bewegungsart means no consignment booking. The return also
            // avoids dereferencing a null konsiLagerAdresse below.
            if (string.IsNullOrWhiteSpace(Lagerbewegungsart))
            {
                TraceLog.Logger.Information("Lagerbewegungsart ist ohne Konsi-Wirkung.");
                return;// == keine Konsi-Buchung
            }

            // Reached only when an address entry with a Bewegungsart exists, so konsiLagerAdresse
            // is not null here.
            Buchungsgrundlage = konsiLagerAdresse.Buchungsgrundlage ?? default;
            LagerbewegungsartWirkung = KonsiLagerData.GetLagerbewegungsartWirkung(Mandant, Lagerbewegungsart);
        }

        /// <summary>
        /// Am Ende der Vorbereitung (als letztes, vor dem eigentlichen Speichern der Nachbearbeitung)
        /// </summary>
        protected virtual void Prepared()
        {
        }

        /// <abstract name="PreparePosRefPaletten"/>
        protected abstract void PreparePosRefPaletten(BelegPosition position, BelegStueckliste stueck, LagerPosition lagerPosition, LagerplatzBuchungContainer buchung);
        #endregion

        #region Nachbearbeitung
        /// <summary>
        /// Am Beginn der Nachbearbeitung
        /// </summary>
        public virtual void Execute()
        {
            try
            {
                // Same guard chain as in Prepare. Execute does nothing after preparation has
                // failed or been cancelled.
                if (Errors.NumberOfErrors > 0) return;
                if (Silent && Errors.NumberOfWarnings > 0) return;
                if (GarritixSupportsCancel && Cancel) return;

                Executing();

                if (GarritixSupportsCancel && Cancel) return;

                Executed();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
                Cancel = true;
                // Same rule as in Prepare: the exception is swallowed only when the GARRITIX can cancel
                // on its own.
                if (GarritixSupportsCancel) return;

                //Fehler an GARRITIX hinausleiten, wenn er noch nicht weiß, dass wir nicht weitermachen wollen
                throw;
            }
        }

        /// <summary>
        /// Am Beginn der Nachbearbeitung
        /// </summary>
        protected virtual void Executing()
        {
        }

        /// <summary>
        /// Am Ende der Nachbearbeitung (als letztes, nachdem der Beleg gespeichert wurde)
        /// </summary>
        protected virtual void Executed()
        {
        }
        #endregion

        #region Allgemeine Methoden

        /// <summary>
        /// Liefert den Lagerjob mit Standardwerten vorbelegt.
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="beleg">Arbeitsbeleg</param>
        /// <returns></returns>
        public static LagerJob GetLagerJob(Mandant man, Beleg beleg)
        {
            // Example text: "Konsi-Lager: Lieferschein (4711) - K100". The same string is used for
            // Memo and Standardtext.
            var jobtext = $"Konsi-Lager: {beleg.Belegart.Bezeichnung} ({beleg.BelegnummerFormatiert}) - {beleg.A0Konto}";
            var jobKonsilager = new LagerJob(man, beleg.Belegdatum, beleg.Belegjahr)
            {
                Erfassungsdatum = beleg.Belegdatum,
                Benutzer = beleg.Bearbeiter,
                Memo = jobtext,
                Standardtext = jobtext,
            };
            return jobKonsilager;
        }

        /// <summary>
        /// Lagerjob speichern.
        /// </summary>
        /// <param name="lagerJob"></param>
        public static void SaveLagerJob(LagerJob lagerJob)
        {
            // SaveJob reports failure through its return value, so errors are logged and turned
            // into an OfficeLineException with code 25020.
            if (!lagerJob.SaveJob())
            {
                TraceLog.Logger.Error(lagerJob.Errors.GetDescriptionSummary());
                TraceLog.Logger.Error(Resources.ErrSaveLagerjob);
                var msg = Resources.ErrSaveLagerjob + " " + lagerJob.Errors.GetDescriptionSummary();
                throw new OfficeLineException(25020, msg);
            }
        }

        #region HandleLagerbuchungenZuBeleg
        /// <summary>
        /// Sammelt die zum Beleg (oder zur übergebenen Position) verbundenen Konsi-Lagerplatzbuchungen.
        /// </summary>
        /// <param name="positionToDelete"></param>
        internal void PreparingDeleteBelegKonsiLagerbuchungen(BelegPosition positionToDelete = default)
        {
            // Works on the shared list, so the buchungen collected before are thrown away on every
            // call.
            var lbuchungen = Lagerbuchungen;
            try
            {
                // All three collections are reset, so collecting twice never deletes a buchung
                // twice. LagerbuchungenByPosDictionary is not reset here.
                lbuchungen.Clear();
                LagerbuchungenIdByPosDictionary.Clear();
                LagerbuchungenIdListOld.Clear();

                #region Neue Positionen
                // A null positionToDelete means the whole Beleg. Only article positions that
                // already have a database handle (> 0) can carry buchungen.
                foreach (var pos in Beleg.Positionen.Where(p =>
                             (positionToDelete == null || p.Handle == positionToDelete.Handle)
                             && p.Positionstyp == Positionstyp.Artikel && p.Handle > 0))
                {
                    // For resolving bills of material the buchungen hang on the component lines,
                    // not on the header position.
                    if (pos.Stuecklistentyp == Stuecklistentyp.Auflösend)
                    {
                        foreach (BelegStueckliste stueck in pos.Stueckliste)
                            ReadPositionLagerbuchungen(pos, stueck);
                    }
                    else
                        ReadPositionLagerbuchungen(pos, null);
                }

                #region Gelöschte Positionen
                // Positions already removed from the Beleg still carry stored buchungen, so they
                // are collected the same way.
                foreach (var pos in Beleg.PositionenDeleted.Where(p =>
                             (positionToDelete == null || p.Handle == positionToDelete.Handle)
                             && p.Positionstyp == Positionstyp.Artikel && p.Handle > 0))
                {
                    if (pos.Stuecklistentyp == Stuecklistentyp.Auflösend)
                    {
                        foreach (BelegStueckliste stueck in pos.Stueckliste)
                            ReadPositionLagerbuchungen(pos, stueck);
                    }
                    else
                        ReadPositionLagerbuchungen(pos, null);
                }
                #endregion

                var Ids = new List<int>();
                foreach (var key in LagerbuchungenIdByPosDictionary.Keys)
                {
                    Ids.AddRange(LagerbuchungenIdByPosDictionary[key]);
                }
                // Example: key lists [5,3] and [3,7] give 3,5,7.
                Ids = Ids.Distinct().OrderBy(e => e).ToList();
                LagerbuchungenIdListOld.AddRange(Ids);
                #endregion
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Stößt das Löschen der Konsi-Lagerplatzbuchungen an.
        /// </summary>
        internal void ExecutingDeleteBelegKonsiLagerbuchungen()
        {
            #region LagerplatzBuchungen für Konsilager-Belege löschen
            // Nothing was collected, so there is nothing to delete. The ID dictionary is also
            // skipped in that case.
            if (!Lagerbuchungen.Any())
                return;
            #region Prüfung
            
            // Achtung: Löschen von nicht Konsi-Lagerbuchungen darf nicht passieren. 
            // Daher wird vor jedem Delete ein Sammeln (PreparingDeleteBelegKonsiLagerbuchungen) durchgeführt.
            // * Es wird aus der Belegposition ein Dictionary generiert, das eine Liste von LagerBuchungsIDs zum Löschen hat.

            #endregion

            try
            {
                Lagerbuchungen.ForEach(lagerplatzBuchung =>
                {
                    // A failed Delete only copies its errors into Errors. The loop goes on, and
                    // Cancel is set below.
                    if (!lagerplatzBuchung.Delete())
                        if (lagerplatzBuchung.Errors.Any())
                            lagerplatzBuchung.Errors.CopyTo(Errors);
                });

                #region OLD wird direkt gelöscht (siehe Hinweise zu die Methoden), so ist bei Referenzumwandlung nach Löschen von nicht übernommenen Positionen, die Referenzilste angepasst und nicht gelöschte LPBuchungen bleiben erhalten
                // Each ID is also deleted directly by position, component and Erfassungsart. The
                // key is parsed back into these parts; a key that cannot be parsed is skipped.
                foreach (var key in LagerbuchungenIdByPosDictionary.Keys)
                {
                    var buchungsIds = LagerbuchungenIdByPosDictionary[key];
                    buchungsIds.ForEach(buchungsId =>
                    {
                        if (GetPosStueckIdFromKey(key, out int belPosId, out int belPosStId, out int? platzId))
                            KonsiLagerData.DeleteKonsiLagerplatzBuchungId(Mandant, belPosId, belPosStId, Beleg.Erfassungsart, buchungsId);
                    });
                }
                #endregion

                // Cancel is never reset here. It only becomes true.
                Cancel = Cancel || Errors.NumberOfErrors > 0;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }

            #endregion
        }

        private void ReadPositionLagerbuchungen(BelegPosition pos, BelegStueckliste stueck)
        {
            if (pos == null) throw new ArgumentNullException(nameof(pos));
            if (stueck != null)
            {
                // Recurses through nested resolving bills of material until the leaf components
                // are reached.
                if (stueck.Stuecklistentyp == Stuecklistentyp.Auflösend)
                {
                    foreach (BelegStueckliste stueck2 in stueck.Stuecklisten)
                        ReadPositionLagerbuchungen(pos, stueck2);// rekursiv
                }
                else
                {
                    // Components without a database handle have no stored buchungen.
                    if (stueck.Handle > 0)
                    {
                        var posBuchungsIdList = KonsiLagerData.GetKonsiLagerplatzBuchungenList(Mandant, pos.Handle, stueck.Handle, pos.Erfassungsart);
                        if (posBuchungsIdList.Any())
                        {
                            InsertPositionLagerbuchungen(pos, stueck, posBuchungsIdList);
                            PrepareLagerbuchungenToDelete(pos, stueck, posBuchungsIdList); // dieses Sammeln kommt auf die Liste/in den Dictionary
                        }
                    }
                }
            }
            else
            {
                // A component handle of 0 stands for a position without a component line, and it
                // matches the key built with posStueckKey 0.
                var posBuchungsIdList = KonsiLagerData.GetKonsiLagerplatzBuchungenList(Mandant, pos.Handle, 0, pos.Erfassungsart);
                if (posBuchungsIdList.Any())
                {
                    InsertPositionLagerbuchungen(pos, default, posBuchungsIdList);
                    PrepareLagerbuchungenToDelete(pos, default, posBuchungsIdList); // dieses Sammeln kommt auf die Liste/in den Dictionary
                }
            }
        }

        private void InsertPositionLagerbuchungen(BelegPosition pos, BelegStueckliste stueck, IList<int> posBuchungsIdList)
        {
            // Guard for callers that do not check for an empty list first.
            if (!posBuchungsIdList.Any()) return;
            var posKey = pos.Handle;
            var posStueckKey = stueck == null ? 0 : stueck.Handle;
            var key = MakePosStueckKey(posKey, posStueckKey);
            // Duplicates inside one call are removed, but IDs added by an earlier call for the
            // same key may repeat. Line 369 deduplicates them again.
            if (LagerbuchungenIdByPosDictionary.ContainsKey(key))
                LagerbuchungenIdByPosDictionary[key].AddRange(posBuchungsIdList.Distinct().ToList());
            else
                LagerbuchungenIdByPosDictionary.Add(key, posBuchungsIdList.Distinct().ToList());
        }

        private void PrepareLagerbuchungenToDelete(BelegPosition pos, BelegStueckliste stueck, IList<int> posBuchungsIdList)
        {
            if (pos == null) throw new ArgumentNullException(nameof(pos));

            try
            {
                foreach (int buchungsId in posBuchungsIdList)
                {
                    string konsibewegungsart = KonsiLagerData.GetLagerbuchungBewegungsart(Mandant, buchungsId);
                    // Loads the stored booking to take its source and target storage places for
                    // the container.
                    LagerplatzbuchungenItem lagerplatzbuchung = Mandant.MainDevice.Entities.Lagerplatzbuchungen.GetItem(buchungsId, Mandant.Id);
                    var lagerplatzBuchung = new LagerplatzBuchungContainer(Mandant, Beleg.Belegdatum, Beleg.Belegjahr)
                    {
                        Lagerbewegungsart = new Lagerbewegungsart(Mandant, Beleg.Belegdatum) { Bewegungsart = konsibewegungsart },
                        Bewegungsart = konsibewegungsart,
                        BuchungsHandle = buchungsId,
                        Bewegungsdatum = Beleg.Belegdatum,
                        HerkunftsLagerplatz = new Lagerplatz(Mandant, Beleg.Belegdatum) { PlatzHandle = lagerplatzbuchung.HerkunftsLPKennungValue },
                        ZielLagerplatz = new Lagerplatz(Mandant, Beleg.Belegdatum) { PlatzHandle = lagerplatzbuchung.ZielLPKennungValue },
                    };
                    // The handler is attached so that messages raised during Delete reach the
                    // consignment message handling.
                    lagerplatzBuchung.Message ??= new Renlarex.OfficeLine.Wawi.Basic.Message();
                    lagerplatzBuchung.Message.MessageBox += KonsiLagerFunctions.Message_MessageBox;
                    // Lets derived handlers add pallet references before the buchung is queued for
                    // deletion.
                    PreparePosRefPaletten(pos, stueck, default, lagerplatzBuchung);
                    Lagerbuchungen.Add(lagerplatzBuchung);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Liefert den definierten Schlüssel aus BelegPosID und BelegPosStID.
        /// </summary>
        internal static string MakePosStueckKey(int belPosId, int belPosStId)
        {
            // Example: position 12, component 0 gives "12:0".
            return $"{belPosId}:{belPosStId}";
        }
        /// <summary>
        /// Liefert den definierten Schlüssel aus BelegPosID, BelegPosStID und PlatzId.
        /// </summary>
        internal static string MakePosStueckKey(int belPosId, int belPosStId, int platzId)
        {
            return $"{belPosId}:{belPosStId}:{platzId}";
        }
        /// <summary>
        /// Liefert aus dem im Format "1:2 oder 1:2:3" zerlegten Schlüssel BelegPosID, BelegPosStID und PlatzId zurück.
        /// </summary>
        /// <returns></returns>
        internal static bool GetPosStueckIdFromKey(string key, out int belPosId, out int belPosStId, out int? platzId)
        {
            belPosId = 0;
            belPosStId = 0;
            platzId = default;
            // Empty parts are dropped, so "12::3" becomes two parts and is read as position 12,
            // component 3.
            string[] keys = key.Split(new[] { ':' }, StringSplitOptions.RemoveEmptyEntries);
            if (keys.Length == 2)
            {
                // ToInt32 is the Renlarex extension; how it handles text that is not a number is
                // decided there.
                belPosId = keys[0].ToInt32();
                belPosStId = keys[1].ToInt32();
                return true;
            }
            if (keys.Length == 3)
            {
                belPosId = keys[0].ToInt32();
                belPosStId = keys[1].ToInt32();
                platzId = keys[2].ToInt32();
                return true;
            }
            // Any other number of parts yields false, and all out values stay 0 or null.
            return false;
        }
        #endregion

        #endregion

        #region IDisposable Support

        private bool _disposedValue = false; // Dient zur Erkennung redundanter Aufrufe

        /// <summary>
        /// Dispose für Basisklasse (abstrakt).
        /// </summary>
        /// <param name="disposing">Wenn true, werden die verwalteten Objekte freigegeben.</param>
        protected virtual void Dispose(bool disposing)
        {
            // A second call does nothing.
            if (!_disposedValue)
            {
                if (disposing)
                {
                    Mandant = null;
                    Beleg = null;
                    Errors = null;
                    _lagerFunctions = null;
                }

                _disposedValue = true;
            }
        }

        // Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// <summary>
        /// Dispose
        /// </summary>
        public virtual void Dispose()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(bool disposing) weiter oben ein.
            Dispose(true);
        }
        #endregion
    }
}
