/*
 * Manages the pallets attached to one stocktaking count list and its positions for a client. The
 * constructor loads the count list document, or throws if it is missing, and then reads the
 * stocktaking method and a pallet flag from its user-defined fields. The count list documents,
 * their positions and their pallet collections are each fetched once and kept in dictionaries
 * keyed by count list id or position key. Later calls hand back the same cached objects, so
 * changes made to them are what SaveState writes back in one transaction. InventurUebernahme
 * finally archives the count list's pallets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using belnetor.RENROZO.Paletten;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Sage100.Integration.Lager;
using Renlarex.OfficeLine.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public class PalettenManagerInventur : PalettenManagerBase
    {
        /// <summary>
        /// Id of a client property holding a connection name for the base class; when that property
        /// is blank, the client's own connection name is used instead.
        /// </summary>
        private const int VpIdExternalConnectionName = 250203921;

        /// <summary>
        /// Count list documents keyed by ZaehllisteID, seeded in the constructor with the list this
        /// manager was created for.
        /// </summary>
        public Dictionary<int, IVBelegeItem> IVBelegList { get; } = new Dictionary<int, IVBelegeItem>();
        /// <summary>
        /// Positions keyed by the PosKey of a reference that holds only count list id and position,
        /// so repeated lookups return the same position object.
        /// </summary>
        public Dictionary<string, IVBelegePositionenItem> IVBelegPositionList { get; } = new Dictionary<string, IVBelegePositionenItem>();

        private readonly Mandant _man;
        private readonly int _zaehllisteId;

        private readonly List<PaletteItem> _palettenAdded;
        /// <summary>
        /// Pallet collections handed out by GetPaletten, keyed by PosKey; every key here is
        /// rewritten by SaveState.
        /// </summary>
        private readonly Dictionary<string, PaletteItemCollection> _ivBelPosPalettenCache;
        /// <summary>
        /// Clones of each collection as first loaded, added together with the matching cache entry
        /// under the same key.
        /// </summary>
        private readonly Dictionary<string, PaletteItemCollection> _ivBelPosPalettenLoaded;

        private InventurTyp _intventurTyp;
        private bool _mitPalettenSynch;
        /// <summary>
        /// Passes the client's real connection and transaction to the base, so the reads and writes
        /// made here run inside them.
        /// </summary>
        public PalettenManagerInventur(
            Mandant man,
            string mitarbeiterNummer,
            DateTime appDatum,
            short belegjahr,
            int zaehllisteId,
            TrackingEventType? verursacherTyp,
            string verursacherTypDetaliert,
            long? verursacherId,
            string verursacherMaschineId) : base(
                man.MainDevice.RealConnection(),
                man.MainDevice.RealTransaction(),
                man.Id,
                new BehaviorConfig(),
                string.IsNullOrWhiteSpace(ConversionHelper.ToString(man.PropertyManager.GetValue(VpIdExternalConnectionName))) ? man.ConnectionName() : ConversionHelper.ToString(man.PropertyManager.GetValue(VpIdExternalConnectionName)),
                mitarbeiterNummer,
                appDatum,
                verursacherTyp,
                verursacherTypDetaliert,
                verursacherId,
                verursacherMaschineId)
        {
            _man = man;
            _zaehllisteId = zaehllisteId;
            _palettenAdded = new List<PaletteItem>();
            // The count list must already exist for this fiscal year, client and id; otherwise
            // construction fails with an error naming both values.
            var iVBel = man.MainDevice.Entities.IVBelege.GetItem(belegjahr, man.Id, zaehllisteId) ?? throw new OfficeLineException(string.Format(Properties.Resources.ErrorInventurNotInitialized, zaehllisteId, belegjahr));
            this.IVBelegList.Add(iVBel.ZaehllisteID, iVBel);
            _ivBelPosPalettenCache = new Dictionary<string, PaletteItemCollection>();
            _ivBelPosPalettenLoaded = new Dictionary<string, PaletteItemCollection>();

            InitInventurType();
        }

        private void InitInventurType()
        {
            var iVBel = this.IVBelegList[_zaehllisteId];
            // Both user-defined fields are required; a client database without them cannot build
            // this manager.
            if (!iVBel.UserDefinedFields.Any(b => b.Name.ToLower() == "USER_MDEInventurmethode".ToLower())) throw new OfficeLineException(25020, "Feld USER_MDEInventurmethode nicht in Inventurtabelle angelegt.");
            var inventurMethode = ConversionHelper.ToInt16(iVBel.UserDefinedFields["USER_MDEInventurmethode"].Value);
            // A stored method of 0 or below falls back to 2 before the cast to InventurTyp.
            if (inventurMethode <= 0) inventurMethode = 2;
            _intventurTyp = (InventurTyp)inventurMethode;

            if (!iVBel.UserDefinedFields.Any(b => b.Name.ToLower() == "USER_OhneNVEBehandlung".ToLower())) throw new OfficeLineException(25020, "Feld USER_OhneNVEBehandlung nicht in Inventurtabelle angelegt.");
            // The boolean read from USER_OhneNVEBehandlung is the flag that InventurUebernahme
            // tests.
            this._mitPalettenSynch = ConversionHelper.ToBoolean(iVBel.UserDefinedFields["USER_OhneNVEBehandlung"].Value);
        }

        private static void ProcessEntnahme(IEnumerable<PaletteKey> palKeys)
        {
            foreach (var palKey in palKeys)
            {
            }
        }

        /// <summary>
        /// Returns the cached count list or loads it through InventurProvider and caches it. Each
        /// id is loaded at most once per manager.
        /// </summary>
        public IVBelegeItem GetIVBeleg(int zaehllisteId)
        {
            if (this.IVBelegList.ContainsKey(zaehllisteId)) return this.IVBelegList[zaehllisteId];
            else
            {
                var newIVBeleg = InventurProvider.GetBeleg(_man, zaehllisteId);
                this.IVBelegList.Add(zaehllisteId, newIVBeleg);
                return newIVBeleg;
            }
        }

        /// <summary>
        /// Looks a position up first by count list id and position number. If nothing is found, it
        /// retries by item number, variant and storage place. The first hit gets its Parent set to
        /// the cached count list and is cached under the reduced key. It returns null when both
        /// lookups fail, and nothing is cached in that case.
        /// </summary>
        private IVBelegePositionenItem GetIVPos(PalettenDataInventur.IVBelPosReference iVBelPosReference)
        {
            PalettenDataInventur.IVBelPosReference belPosRef = new PalettenDataInventur.IVBelPosReference
            {
                ZaehllisteId = iVBelPosReference.ZaehllisteId,
                Position = iVBelPosReference.Position
            };
            if (this.IVBelegPositionList.ContainsKey(belPosRef.PosKey)) return this.IVBelegPositionList[belPosRef.PosKey];
            var ivPos = InventurProvider.GetBelegPosition(_man, iVBelPosReference.ZaehllisteId, iVBelPosReference.Position);
            if (ivPos == null) ivPos = InventurProvider.GetBelegPosition(_man, iVBelPosReference.ZaehllisteId, iVBelPosReference.Artikelnummer, iVBelPosReference.AuspraegungId, iVBelPosReference.PlatzId);
            if (ivPos == null) return null;
            else
            {
                ivPos.Parent = GetIVBeleg(iVBelPosReference.ZaehllisteId);
                this.IVBelegPositionList.Add(belPosRef.PosKey, ivPos);
                return ivPos;
            }
        }

        /// <summary>
        /// Resolves every position reference that carries the given shipping unit in the fiscal
        /// year, reusing cached positions. Unresolved references add null entries to the result.
        /// </summary>
        public List<IVBelegePositionenItem> GetInventurePositionenMitPalette(long versandeinheit, short belegjahr)
        {
            var returnList = new List<IVBelegePositionenItem>();
            IEnumerable<PalettenDataInventur.IVBelPosReference> ivBelPosReferences = PalettenDataInventur.GetInventurePositionenMitPalette(_man, versandeinheit, belegjahr);
            foreach (var ivBelPosReference in ivBelPosReferences)
            {
                if (IVBelegPositionList.ContainsKey(ivBelPosReference.PosKey)) returnList.Add(IVBelegPositionList[ivBelPosReference.PosKey]);
                else returnList.Add(GetIVPos(ivBelPosReference));
            }
            return returnList;
        }

        /// <summary>
        /// Returns the pallets of one position, loading them on first request. The returned
        /// collection is the cached instance, so callers edit what SaveState will persist.
        /// </summary>
        public PaletteItemCollection GetPaletten(IVBelegePositionenItem ivPos)
        {
            PalettenDataInventur.IVBelPosReference belPosRef = new PalettenDataInventur.IVBelPosReference
            {
                Position = ivPos.Position,
                ZaehllisteId = ivPos.ZaehllisteID
            };
            if (this._ivBelPosPalettenCache.ContainsKey(belPosRef.PosKey)) return this._ivBelPosPalettenCache[belPosRef.PosKey];
            else
            {
                var paletten = PaletteDataInventur.Get(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, belPosRef.ZaehllisteId, belPosRef.Position);
                this._ivBelPosPalettenCache.Add(belPosRef.PosKey, paletten);
                this._ivBelPosPalettenLoaded.Add(belPosRef.PosKey, paletten.Clone());
                return paletten;
            }
        }

        /// <summary>
        /// Document-level pallets use position 0 as their key. They share the cache with position
        /// pallets and are saved the same way.
        /// </summary>
        public PaletteItemCollection GetPaletten(IVBelegeItem ivBeleg)
        {
            PalettenDataInventur.IVBelPosReference belPosRef = new PalettenDataInventur.IVBelPosReference
            {
                Position = 0,
                ZaehllisteId = ivBeleg.ZaehllisteID
            };
            if (this._ivBelPosPalettenCache.ContainsKey(belPosRef.PosKey)) return this._ivBelPosPalettenCache[belPosRef.PosKey];
            else
            {
                var paletten = PaletteDataInventur.Get(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, belPosRef.ZaehllisteId, belPosRef.Position);
                this._ivBelPosPalettenCache.Add(belPosRef.PosKey, paletten);
                this._ivBelPosPalettenLoaded.Add(belPosRef.PosKey, paletten.Clone());
                return paletten;
            }
        }

        /// <summary>
        /// Replaces the stored pallets for every cached key by deleting and then reinserting the
        /// cached collection. Only keys fetched through GetPaletten are written. If any step
        /// throws, the exception is logged and rethrown, and the finally block rolls back because
        /// inTransaction is still true. After a commit the flag is false, so no rollback follows.
        /// </summary>
        public void SaveState()
        {
            var inTransaction = false;
            try
            {
                _man.MainDevice.GenericConnection.BeginTransaction();
                inTransaction = true;
                foreach (var palPosKey in this._ivBelPosPalettenCache.Keys)
                {
                    var keyParts = PalettenDataInventur.IVBelPosReference.FromString(palPosKey);

                    PaletteDataInventur.Delete(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, keyParts.ZaehllisteId, keyParts.Position);
                    PaletteDataInventur.Insert(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, keyParts.ZaehllisteId, keyParts.Position, _ivBelPosPalettenCache[palPosKey]);
                }
                _man.MainDevice.GenericConnection.CommitTransaction();
                inTransaction = false;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
            finally
            {
                if (inTransaction) _man.MainDevice.GenericConnection.RollbackTransaction();
            }
        }

        /// <summary>
        /// Archives the pallets of the count list given to the constructor, using the client's real
        /// connection and transaction.
        /// </summary>
        public void InventurUebernahme()
        {
            if (this._mitPalettenSynch)
            {
                IEnumerable<PaletteKey> palKeysDel = PalettenDataInventur.GetEntnamePalettenKeys(_man, _zaehllisteId, this._intventurTyp);
            }
            PaletteDataInventur.ArchiveIVPaletten(_man.MainDevice.RealConnection(), _man.MainDevice.RealTransaction(), _man.Id, _zaehllisteId);
        }
    }
}
