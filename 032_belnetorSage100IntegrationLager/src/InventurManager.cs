/*
 * Keeps one inventory count list's header and position rows in memory for a client, so repeated
 * lookups and new lines go through a single cache. Positions are cached under a key of list,
 * upper-cased article number, variant and place. Lookups try the cache first and fall back to
 * InventurProvider, which can also create missing rows with the Inventur engine object built in
 * the constructor. Execute then saves every cached position in one transaction.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Data.QueryContainers.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

#endregion

namespace belnetor.Sage100.Integration.Lager {
    public class InventurManager
    {
        private readonly Mandant _man;
        private readonly IVBelegeItem _ivBeleg;
        private Renlarex.OfficeLine.Wawi.LagerEngine.Inventur _inventur { get; }

        public InventurTyp InventurTyp
        {
            get { return (InventurTyp) ConversionHelper.ToInt16(_ivBeleg.UserDefinedFields["USER_MDEInventurmethode"].Value); }
        }

        /// <summary>
        /// Upper-casing makes the article part case-insensitive: list 12, article ab-1, variant 0,
        /// place 7 gives 12:AB-1:0:7, the same key as for AB-1.
        /// </summary>
        public static string GetKeyForPosition(int zaehllisteId, string artikelnummer, int auspraegungId, int platzId)
        {
            return
                $"{zaehllisteId}:{artikelnummer.ToUpperInvariant()}:{auspraegungId}:{platzId}";
        }

        /// <summary>
        /// Entries are only added, never removed, so Execute saves every position fetched or
        /// created during this instance's lifetime.
        /// </summary>
        public Dictionary<string, IVBelegePositionenItem> InventurPositionen { get; } =
            new Dictionary<string, IVBelegePositionenItem>();

        public Dictionary<int, IVBelegeItem> InventurBelege { get; } = new Dictionary<int, IVBelegeItem>();

        public InventurManager(Mandant man, int zaehlisteId, short belegjahr, DateTime datum)
        {
            _man = man;
            _ivBeleg = man.MainDevice.Entities.IVBelege.GetItem(belegjahr, man.Id, zaehlisteId);
            InventurBelege.Add(zaehlisteId, _ivBeleg);

            _inventur = new Renlarex.OfficeLine.Wawi.LagerEngine.Inventur(man, datum, belegjahr);
        }

        /// <summary>
        /// Loads a header at most once per list id; a null result is stored as well, so later calls
        /// keep returning null.
        /// </summary>
        public IVBelegeItem GetBeleg(Mandant man, int zaehllisteId)
        {
            if (InventurBelege.ContainsKey(zaehllisteId))
                return InventurBelege[zaehllisteId];

            var item = InventurProvider.GetBeleg(man, zaehllisteId);

            InventurBelege.Add(zaehllisteId, item);
            return item;
        }

        /// <summary>
        /// Always queries the database, but adds only rows whose key is not yet cached, so an
        /// earlier cached object wins over the fresh copy. The result filters the whole cache, so
        /// it also includes matching rows cached by other calls.
        /// </summary>
        public List<IVBelegePositionenItem> GetPositionen(Mandant man, int zaehllisteId, int platzId)
        {
            var pos = InventurProvider.GetBelegPositionen(man, zaehllisteId, platzId);

            foreach (var item in pos)
            {
                var key = GetKeyForPosition(zaehllisteId, item.ArtikelnummerValue, item.AuspraegungIDValue, platzId);
                if (InventurPositionen.ContainsKey(key))
                {
                    continue;
                }

                InventurPositionen.Add(key, item);
            }

            var results = InventurPositionen.Values.Where(
                i => i != null && i.Mandant == man.Id && i.ZaehllisteID == zaehllisteId && i.PlatzID == platzId).ToList();
            return results?.Any() ?? false ? results : new List<IVBelegePositionenItem>();
        }

        /// <summary>
        /// Searches only the cache, never the database; a position not already loaded by another
        /// call gives null.
        /// </summary>
        public IVBelegePositionenItem GetPosition(Mandant man, int zaehllisteId, int position)
        {
            var result =
                InventurPositionen.Values.FirstOrDefault(
                    i => i != null && i.Mandant == man.Id && i.ZaehllisteID == zaehllisteId && i.Position == position);
            // The filter already requires the asked list id, so asking for list 0 always gives
            // null.
            return result == null || result.ZaehllisteID == 0 ? null : result;
        }

        public IVBelegePositionenItem GetPosition(Mandant man, int zaehllisteId, string artikelnummer,
            int auspraegungId, int platzId, bool createIfNotExists = false, string beschreibung = null,
            bool editFlag = false)
        {
            var key = GetKeyForPosition(zaehllisteId, artikelnummer, auspraegungId, platzId);
            // A cache hit is returned as it is; lookups that found nothing are not cached.
            if (InventurPositionen.ContainsKey(key))
            {
                return InventurPositionen[key];
            }

            var result = InventurProvider.GetBelegPosition(man, zaehllisteId, artikelnummer, auspraegungId, platzId);

            if (result == null && createIfNotExists)
            {
                var beleg = GetBeleg(man, zaehllisteId);

                // Case is ignored, so empty or Empty also create an empty-place line instead of an
                // article line.
                if (artikelnummer.ToLower() != "EMPTY".ToLower())
                {
                    InventurProvider.ArtikelHinzufuegen(man, _inventur, zaehllisteId, beleg.InventurmethodeValue, platzId,
                        artikelnummer, auspraegungId, "", beschreibung, editFlag);
                }
                else
                {
                    InventurProvider.LagerplatzLeerHinzufuegen(man, _inventur, zaehllisteId,
                        beleg.InventurmethodeValue, platzId, beschreibung, editFlag);
                }

                // The provider methods return nothing, so the new row is read back from the
                // database under the same key.
                result = InventurProvider.GetBelegPosition(man, zaehllisteId, artikelnummer, auspraegungId, platzId);
            }

            // A null result is not cached, so a later call with createIfNotExists for the same key
            // can still create the line; Add would also throw on a duplicate
            // key.
            if (result != null)
                InventurPositionen.Add(key, result);

            return result;
        }

        /// <summary>
        /// Adds every article/variant that has a position at this place to the list; the rows the
        /// provider saves are not put into the cache.
        /// </summary>
        public void LagerplatzHinzufuegen(int zaehllisteId, int platzId, string beschreibung, bool editFlag)
        {
            InventurProvider.LagerplatzHinzufuegen(_man, _inventur, zaehllisteId,
                GetBeleg(_man, zaehllisteId).InventurmethodeValue, platzId, beschreibung, editFlag);
        }

        /// <summary>
        /// trans is true only between begin and commit, so finally rolls back only when something
        /// threw inside the open transaction; the exception is logged and rethrown.
        /// </summary>
        public void Execute()
        {
            var trans = false;
            try
            {
                _man.MainDevice.GenericConnection.BeginTransaction();
                trans = true;

                foreach (var ivPos in InventurPositionen.Values)
                {
                    ivPos.Save((EntitySaveOptions) 4);
                }

                _man.MainDevice.GenericConnection.CommitTransaction();
                trans = false;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                throw;
            }
            finally
            {
                if (trans)
                    _man.MainDevice.GenericConnection.RollbackTransaction();
            }
        }
    }
}
