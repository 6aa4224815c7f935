/*
 * Holds the state of one unit of pallet work: the active behaviour config with a push/pop stack,
 * causer data for tracking, sets of source and target pallet keys, a pallet data provider, a
 * tracking queue and a KommBelegManager built around this manager. GetNewPalette creates a pallet,
 * queues a Create event and registers the pallet as a target, and CreatePalette adds a position,
 * carrier and release status on top of that. Execute then writes everything in a fixed order
 * inside one transaction and clears the queue and documents only on success.
 */
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using static Dapper.SqlMapper;

namespace belnetor.RENROZO.Paletten
{
    public abstract class PalettenManagerBase
    {
        /// <summary>
        /// Current config. PushBehaviorConfig and PopBehaviorConfig swap it, keeping earlier values
        /// on BehaviourConfigStack.
        /// </summary>
        protected BehaviorConfig _behaviourConfig;
        public readonly string Hersteller;
        public readonly string MitarbeiterNummer;

        private readonly KommBelegManager _kommManager;
        protected KommBelegManager KommBelegManager { get { return _kommManager; } }

        /// <summary>
        /// Causer data copied into every TrackingEvent this manager creates.
        /// </summary>
        protected internal TrackingEventType? _verursacherTyp;
        protected internal readonly string _verursacherTypDetaliert;
        protected internal long? _verursacherId;
        protected internal readonly string _verursacherMaschineId;

        public BehaviorConfig BehaviorConfig { get { return _behaviourConfig; } }
        public TrackingEventType? VerursacherTyp { get { return _verursacherTyp; } }
        public string VerursacherTypDetaliert { get { return _verursacherTypDetaliert; } }
        public long? VerursacherId { get { return _verursacherId; } }
        public string VerursacherMaschineId { get { return _verursacherMaschineId; } }
        /// <summary>
        /// Collection keys of the pallets touched as sources and as targets; GetNewPalette adds
        /// each new pallet to ZielPaletten.
        /// </summary>
        public HashSet<string> QuellPaletten { get; } = new HashSet<string>();
        public HashSet<string> ZielPaletten { get; } = new HashSet<string>();
        public PaletteData PalettenDataProvider = new PaletteData();
        public TrackingQueue TrackingQueue { get; } = new TrackingQueue();
        protected Stack<BehaviorConfig> BehaviourConfigStack { get; set; } = new Stack<BehaviorConfig>();
        
        protected internal List<belnetor.Shared.Data.ChargeItem> _chargenCache = new List<belnetor.Shared.Data.ChargeItem>();
        protected internal List<belnetor.Shared.Data.SeriennummerItem> _seriennummernCache = new List<belnetor.Shared.Data.SeriennummerItem>();

        public PalettenManagerBase(IDbConnection conn, IDbTransaction trans, short manId, BehaviorConfig behaviourConfig
            , string hersteller, string mitarbeiterNummer, DateTime appDatum, TrackingEventType? verursacherTyp
            , string verursacherTypDetaliert, long? verursacherId, string verursacherMaschineId)
        {
            _behaviourConfig = behaviourConfig;
            Hersteller = hersteller;
            MitarbeiterNummer = mitarbeiterNummer;

            // The KommBelegManager receives this manager and runs first in Execute, before pallet
            // masters and tracking events are saved.
            _kommManager = new KommBelegManager(conn, trans, manId, this, appDatum);

            _verursacherTyp = verursacherTyp;
            _verursacherTypDetaliert = verursacherTypDetaliert;
            _verursacherId = verursacherId;
            _verursacherMaschineId = verursacherMaschineId;
        }

        /// <summary>
        /// Must be paired with PopBehaviorConfig. Nesting works because each push saves the config
        /// it replaces.
        /// </summary>
        public void PushBehaviorConfig(BehaviorConfig config)
        {
            BehaviourConfigStack.Push(_behaviourConfig);

            _behaviourConfig = config;
        }

        public void PopBehaviorConfig()
        {
            // Popping more often than pushing throws InvalidOperationException from the empty
            // stack.
            _behaviourConfig = BehaviourConfigStack.Pop();
        }

        protected PaletteItem GetPalette(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr)
        {
            return PalettenDataProvider.Get(conn, trans, manId, versandeinheit, belegJahr); ;
        }

        protected PaletteItem GetPalette(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit)
        {
            return PalettenDataProvider.Get(conn, trans, manId, versandeinheit);
        }

        public PaletteItem GetNewPalette(IDbConnection conn, IDbTransaction trans, short manId, DateTime appDatum, long versandeinheit = 0, short belegjahr = 0
            , string machineNummer = null, int externalILN = 0, PaletteItem templatePalette = null)
        {
            // A blank machine number is taken from the client property MaschinenNr. A value that
            // isn't a valid short, such as "M7", is passed to the provider as 0, while MaschinenNr
            // on the pallet keeps the text "M7".
            if (string.IsNullOrWhiteSpace(machineNummer))
                machineNummer = MandantPropertyManager.GetValue(conn, trans, manId, MandantProperty.MaschinenNr);

            short machineNummerNum;
            if (!short.TryParse(machineNummer, out machineNummerNum))
                machineNummerNum = 0;

            var p = PalettenDataProvider.GetNewPalette(conn, trans, manId, Hersteller, versandeinheit, belegjahr, externalILN, machineNummerNum, templatePalette);
            // The production date uses the local clock, not appDatum; appDatum goes only into the
            // tracking event.
            p.Herstellungsdatum = DateTime.Now;
            p.HergestelltVon = Hersteller;
            p.HergestelltVonBenutzer = MitarbeiterNummer;
            p.MaschinenNr = machineNummer;
            // The USER_Betrieb user field is set only when the pallet's field set defines it.
            if (p.UserDefinedFields.Contains("USER_Betrieb"))
                p.UserDefinedFields["USER_Betrieb"].Value = Hersteller;

            PaletteDataFunctions.InitFreigabeStatus(conn, trans, manId, MitarbeiterNummer, p);

            // The queued Create event refers to p itself, so later changes to p show up in it
            // until the event's palette is replaced.
            var trackingEvent = new TrackingEvent(manId, appDatum, MitarbeiterNummer, _verursacherTyp, _verursacherTypDetaliert, _verursacherId
                , _verursacherMaschineId)
            {
                Palette = p,
                EventTyp = TrackingEventType.Create
            };

            TrackingQueue.Enqueue(trackingEvent);

            if (!ZielPaletten.Contains(p.CollectionKey))
                ZielPaletten.Add(p.CollectionKey);

            return p;
        }

        public void SetLadungstraeger(IDbConnection conn, IDbTransaction trans, short manId, PaletteItem palItem
            , string ltKennzeichen)
        {
            var palStamm = GetPaletteStamm(conn, trans, manId, palItem.Versandeinheit, palItem.Belegjahr);

            // The carrier must exist for the client as type Ladungstraeger; otherwise an
            // ArgumentException with the resource message is thrown.
            if (string.IsNullOrWhiteSpace(ltKennzeichen))
                throw new ArgumentNullException(nameof(ltKennzeichen));

            var ladungstrag = (LadungstraegerData.Get(conn, trans, manId, ltKennzeichen, Ladungstraegertyp.Ladungstraeger)
                ?? throw new ArgumentException(string.Format(Properties.Resources.ErrorObjectInitFailed, "Ladungstrager", ltKennzeichen)));
            palStamm.SetLadungstraeger(ladungstrag);
            // The master and the passed item can be different objects, so both get the carrier to
            // keep them in agreement.
            if (palStamm != palItem) palItem.SetLadungstraeger(ladungstrag);
        }

        public PaletteItem CreatePalette(IDbConnection conn, IDbTransaction trans, short manId, DateTime appDatum, ArtikelItem artikel
            , int auspraegungId, MengePositionItem menge, long versandeinheit = 0, short belegjahr = 0, string machineNummer = null
            , int externalILN = 0, string ladungstraeger = null)
        {
            // Builds on GetNewPalette, so the Create event and the ZielPaletten entry already
            // exist at this point.
            var p = GetNewPalette(conn, trans, manId, appDatum, versandeinheit, belegjahr, machineNummer, externalILN);

            // Without a quantity, FreigabeStatus stays as GetNewPalette initialized it, and
            // LagerplatzID below becomes null.
            if (menge != null)
                // Anfangsstatus für neue Paletten in der Palettierung ist freigegeben
                p.FreigabeStatus = FreigabeStatus.Freigegeben;

            if (artikel != null)
            {
                // The new position starts with quantity 0 and has its user fields reloaded by its
                // own class name before SetMenge applies the requested quantity.
                var pp = p.AddPosition(artikel, auspraegungId, 0, UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, new PalettePosItem().UserDefinedFieldsClassName));
                pp.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, pp.UserDefinedFieldsClassName);
                pp.SetMenge(menge);
            }

            // Without a carrier code, setting the carrier is left to
            // PaletteLadungstraegerData.SetLadungstraeger.
            if (!string.IsNullOrWhiteSpace(ladungstraeger))
                SetLadungstraeger(conn, trans, manId, p, ladungstraeger);
            else
                PaletteLadungstraegerData.SetLadungstraeger(conn, trans, manId, p);
                
            // Runs a second time, now after the explicit Freigegeben status, the position and the
            // carrier are on the pallet.
            PaletteDataFunctions.InitFreigabeStatus(conn, trans, manId, MitarbeiterNummer, p);

            // The last queued event, normally the Create event from GetNewPalette, gets its
            // palette replaced by a Clone(true) result before LagerplatzID and EntityStatus are
            // set on p.
            var lastTrackingEvent = TrackingQueue.LastOrDefault();
            if (lastTrackingEvent != null)
                // Copy-on-write
                lastTrackingEvent.Palette = lastTrackingEvent.Palette.Clone(true);

            p.LagerplatzID = menge?.LagerPlatzId;
            p.EntityStatus = EntityStatus.Unchanged;

            // The caller receives a Clone(true) result, not p itself.
            return p.Clone(true);
        }

        public PaletteItem GetPaletteStamm(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr)
        {
            return PalettenDataProvider.GetStamm(conn, trans, manId, versandeinheit, belegJahr);
        }

        public PalettePosItem GetPalettePosStamm(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit, short belegJahr, int stId)
        {
            var p = PalettenDataProvider.GetStamm(conn, trans, manId, versandeinheit, belegJahr);

            // Positions are searched after ToFlatList, and Find returns null when no StID matches.
            return p.Positionen.ToFlatList().Find(c => c.StID == stId);
        }

        public virtual void Execute(IDbConnection conn, IDbTransaction trans)
        {
            // Save order is KommBelegManager, then pallet masters, then the tracking queue, all in
            // one transaction. When the transaction is local, a failure in any step undoes the
            // others.
            var localTransaction = false;
            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    localTransaction = true;
                }

                _kommManager.Execute(conn, trans);

                PalettenDataProvider.SaveStamm(conn, trans);

                TrackingEventData.Insert(conn, trans, TrackingQueue);

                // Reset after commit so the finally block doesn't roll back. Any exception before
                // this point leaves it true, so a local transaction is rolled back and disposed.
                if (localTransaction)
                {
                    trans.Commit();
                    trans.Dispose();
                }
                localTransaction = false;

                // Documents and queue are cleared only after every save succeeded. With a caller's
                // transaction, this happens before the caller commits.
                _kommManager.KomBelege.Clear();
                TrackingQueue.Clear();
            }
            catch
            {
                throw;
            }
            finally
            {
                if (localTransaction)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                }
            }

        }
    }
}
