/*
 * Loads and caches, for one Beleg of a Mandant, all lookup data that Zusatzkosten handling needs:
 * Bereiche, Kostenarten, Konto items with their articles, Kreditor zones with PLZ entries, zone
 * price lists with positions, and the Rahmenverträge named by article positions. InitZusatzkosten
 * first resets everything through Clear, snapshots the Beleg header values, resolves the Versender
 * from the Beleg's Versand value, and then fills the dictionaries in a fixed order, because later
 * steps read earlier results. BelegCalculatorGueltig compares a Beleg against that snapshot so a
 * caller can tell whether the cached data still matches. GetBelegPreislisten filters the cached
 * price lists for one Kostenart, as of the snapshotted Liefertermin. The dictionaries are created
 * only in Clear, so Initialize or the two-argument constructor must run before any other member is
 * used.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

using Renlarex.Licensing.OfficeLine;
using Renlarex.Core.Tools;

using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Holds one snapshot of Zusatzkosten data per Beleg; calling Initialize again discards the
    /// previous content.
    /// </summary>
    public class BelegCalculator
    {
        /// <summary>
        /// Filled by InitZusatzkosten from the Beleg's Versand value and passed on to the zone and
        /// price-list queries; it is empty until then.
        /// </summary>
        private string _versender = string.Empty;

        /// <summary>
        /// Each dictionary is keyed by the loaded item's own Id, or by Kostenart for the Arten
        /// list, and stays null until Clear has run.
        /// </summary>
        private IDictionary<int, ZusatzkostenBereichItem> _zkBereicheList;
        private IDictionary<string, ZusatzkostenArtItem> _zkArtenList;
        private IDictionary<int, ZusatzkostenKontoItem> _zkKontoList;
        private IDictionary<int, ZusatzkostenKontoArtikelItem> _zkKontoArtikelList;
        /// <summary>
        /// Unlike ZkKreditorZonenList, this holds every selectable zone for the Versender, not just
        /// the zones matched to this Beleg.
        /// </summary>
        private IDictionary<int, ZusatzkostenKreditorZonenItem> _zkKreditorAlleZonenList;
        private IDictionary<int, ZusatzkostenKreditorZonenItem> _zkKreditorZonenList;
        private IDictionary<int, ZusatzkostenKreditorZonenPlzItem> _zkKreditorZonenPlzList;
        private IDictionary<int, ZusatzkostenKreditorZonenPreislistenItem> _zkKreditorZonenPreislistenList;
        private IDictionary<int, ZusatzkostenKreditorZonenPreislistenPosItem> _zkKreditorZonenPreislistenPosList;
        private IDictionary<int, RahmenvertragItem> _rahmenvertraegeList;

        /// <summary>
        /// Snapshot of the Beleg header taken by SetInitialWerte; BelegCalculatorGueltig compares
        /// later values against these fields.
        /// </summary>
        private string _initialBelegart;
        private string _initialLieferbedingung;
        private string _initialVersandart;
        /// <summary>
        /// Also serves as the reference date for choosing valid price lists in GetBelegPreislisten.
        /// </summary>
        private DateTime _initialLiefertermin;
        private string _initialKonto;
        private string _initialKontoGruppe;
        private string _initialLand;
        private string _initialPlz;

        #region constructors / Destructor
        /// <summary>
        /// Leaves every dictionary null, so Initialize must be called before the properties or
        /// GetBelegPreislisten are used.
        /// </summary>
        public BelegCalculator()
        {
        }
        /// <summary>
        /// Loads everything at once; exceptions from loading are logged and then propagate out of
        /// the constructor.
        /// </summary>
        public BelegCalculator(Mandant man, Beleg beleg) : this()
        {
            InitZusatzkosten(man, beleg);
        }
        #endregion

        #region Properties
        /// <summary>
        /// The properties return the internal dictionaries themselves, so changes made by a caller
        /// affect this calculator's cache.
        /// </summary>
        public IDictionary<int, ZusatzkostenBereichItem> ZkBereicheList
        {
            get { return _zkBereicheList; }
        }

        public IDictionary<string, ZusatzkostenArtItem> ZkArtenList
        {
            get { return _zkArtenList; }
        }

        public IDictionary<int, ZusatzkostenKontoItem> ZkKontoList
        {
            get { return _zkKontoList; }
        }
        public IDictionary<int, ZusatzkostenKontoArtikelItem> ZkKontoArtikelList
        {
            get { return _zkKontoArtikelList; }
        }

        public IDictionary<int, ZusatzkostenKreditorZonenItem> ZkKreditorAlleZonenList
        {
            get { return _zkKreditorAlleZonenList; }
        }

        public IDictionary<int, ZusatzkostenKreditorZonenItem> ZkKreditorZonenList
        {
            get { return _zkKreditorZonenList; }
        }

        public IDictionary<int, ZusatzkostenKreditorZonenPlzItem> ZkKreditorZonenPlzList
        {
            get { return _zkKreditorZonenPlzList; }
        }

        public IDictionary<int, ZusatzkostenKreditorZonenPreislistenItem> ZkKreditorZonenPreislistenList
        {
            get { return _zkKreditorZonenPreislistenList; }
        }

        public IDictionary<int, ZusatzkostenKreditorZonenPreislistenPosItem> ZkKreditorZonenPreislistenPosList
        {
            get { return _zkKreditorZonenPreislistenPosList; }
        }

        public IDictionary<int, RahmenvertragItem> RahmenvertraegeList
        {
            get { return _rahmenvertraegeList; }
        }

        /// <summary>
        /// Empty until InitZusatzkosten has run, and reset to empty by Clear.
        /// </summary>
        public string Versender
        {
            get { return _versender; }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Public entry point for loading or reloading the cache for a Beleg.
        /// </summary>
        public void Initialize(Mandant man, Beleg beleg)
        {
            InitZusatzkosten(man, beleg);
        }

        /// <summary>
        /// Runs in a fixed order: reset, snapshot, Versender, then the queries; the zone and
        /// price-list readers need the Versender, and the position and Konto-Artikel loops need the
        /// lists filled before them.
        /// </summary>
        internal void InitZusatzkosten(Mandant man, Beleg beleg)
        {
            // Checked before Clear so that a bad argument leaves the previous cache unchanged.
            if (man == null)
                throw new ArgumentNullException("man");
            if (beleg == null)
                throw new ArgumentNullException("beleg");

            try
            {
                // Creates fresh dictionaries; without this the Add calls below would fail on keys
                // left over from an earlier Beleg.
                Clear();
                // The snapshot is taken before loading, so GetBelegPreislisten uses this Beleg's
                // Liefertermin.
                SetInitialWerte(beleg);
                _versender = ZusatzkostenDivData.LookupVersandartVersender(man, beleg.Versand);

                ZusatzkostenBereichItem zkBereichItem;
                // Each reader row supplies only an ID; the full item is fetched separately, and
                // rows whose item comes back null are skipped.
                using (IDataReader reader = ZusatzkostenDivData.BelegZusatzkostenBereicheReader(man, beleg))
                {
                    while (reader.Read())
                    {
                        zkBereichItem = ZusatzkostenBereichItemData.Get(man, ((IDataRecord)reader)["ZkBereichID"].ToInt32());
                        if (zkBereichItem != null)
                            ZkBereicheList.Add(zkBereichItem.Id, zkBereichItem);
                    }
                }

                ZusatzkostenArtItem zkArtItem;
                using (IDataReader reader = ZusatzkostenDivData.BelegZusatzkostenBereicheKostenartenReader(man, beleg))
                {
                    while (reader.Read())
                    {
                        zkArtItem = ZusatzkostenArtItemData.Get(man, ((IDataRecord)reader)["Kostenart"].ToString());
                        if (zkArtItem != null)
                            ZkArtenList.Add(zkArtItem.Kostenart, zkArtItem);
                    }
                }

                // No duplicate check is made here, so two returned items with the same Id make Add
                // throw.
                IList<ZusatzkostenKontoItem> zonenKostenList = ZusatzkostenDivData.GetBelegZusatzkostenKontoItems(man, beleg);
                foreach (ZusatzkostenKontoItem item in zonenKostenList)
                {
                    ZkKontoList.Add(item.Id, item);
                }

                // liest alle Zonen, die überhaupt zur Auswahl stehen (also mit Kostenfeld aber ohne Kostenart)
                // i. d. R. aus allen Bereichen des Mandanten - zumindest aber aus allen ausgewählten Bereichen
                IList<ZusatzkostenKreditorZonenItem> zonenList = ZusatzkostenDivData.GetKreditorZonenItems(man, Versender, true);
                foreach (ZusatzkostenKreditorZonenItem item in zonenList)
                {
                    // The ContainsKey guard lets the query return the same zone more than once
                    // without failing.
                    if (!ZkKreditorAlleZonenList.ContainsKey(item.Id))
                        ZkKreditorAlleZonenList.Add(item.Id, item);
                }

                // liest alle Zonen, die anhand von Kreditor, Lieferbedingung, Zoneninfo (Land, PLZ) in
                // jeweiligen ZonenPLZ-Tabellen hinterlegt sind
                // dazu findet der DataReader die entsprechenden (direkt oder indirekt) verknüpften Zonen
                // die direkt verknüpften müssen - unter Anderem - eine Kostenart haben
                using (IDataReader reader = ZusatzkostenDivData.BelegZusatzkostenZonenReader(man, beleg, Versender))
                {

                    // One row per zone PLZ entry; several rows can share a ZonenID, so each zone
                    // is fetched only the first time its ID appears.
                    while (reader.Read())
                    {
                        ZusatzkostenKreditorZonenPlzItem zkZonenPlzItem
                                            = ZusatzkostenKreditorZonenPlzItemData.Get(man, ((IDataRecord)reader)["ZonenPlzID"].ToInt32());
                        // PLZ entries are stored without a ContainsKey guard, so a repeated
                        // ZonenPlzID ends the load with an exception.
                        ZkKreditorZonenPlzList.Add(zkZonenPlzItem.Id, zkZonenPlzItem);

                        if (!ZkKreditorZonenList.ContainsKey(((IDataRecord)reader)["ZonenID"].ToInt32()))
                        {
                            ZusatzkostenKreditorZonenItem zkZonenItem
                                                        = ZusatzkostenKreditorZonenItemData.Get(man, ((IDataRecord)reader)["ZonenID"].ToInt32());
                            if (zkZonenItem != null)
                                ZkKreditorZonenList.Add(zkZonenItem.Id, zkZonenItem);
                        }
                    }
                }

                // Only the price-list headers are read here; their positions are loaded in the
                // next loop.
                using (IDataReader reader = ZusatzkostenDivData.BelegZusatzkostenZonenPreislistenReader(man, beleg, Versender))
                {
                    while (reader.Read())
                    {
                        ZusatzkostenKreditorZonenPreislistenItem zkZonenPreislistenItem
                                            = ZusatzkostenKreditorZonenPreislistenItemData.Get(man, ((IDataRecord)reader)["ID"].ToInt32());
                        if (zkZonenPreislistenItem != null)
                            ZkKreditorZonenPreislistenList.Add(zkZonenPreislistenItem.Id, zkZonenPreislistenItem);
                    }
                }

                // Positions are loaded per price list found above, so only positions of lists
                // relevant to this Beleg are cached.
                foreach (KeyValuePair<int, ZusatzkostenKreditorZonenPreislistenItem> pair in ZkKreditorZonenPreislistenList)
                {
                    IList<ZusatzkostenKreditorZonenPreislistenPosItem> zkZonenPreislistenPosList
                                        = ZusatzkostenDivData.GetZonenPreislistenPosItems(man, pair.Value.Id);
                    foreach (ZusatzkostenKreditorZonenPreislistenPosItem item in zkZonenPreislistenPosList)
                    {
                        ZkKreditorZonenPreislistenPosList.Add(item.Id, item);
                    }
                }

                // Runs over the Konto items loaded earlier, passing three empty strings as the
                // remaining arguments to GetKontoArtikelItems.
                foreach (ZusatzkostenKontoItem zkKontoItem in ZkKontoList.Values)
                {
                    IList<ZusatzkostenKontoArtikelItem> zkKontoArtikelItemList
                                        = ZusatzkostenDivData.GetKontoArtikelItems(man, zkKontoItem.Id, "", "", "");
                    foreach (ZusatzkostenKontoArtikelItem item in zkKontoArtikelItemList)
                    {
                        ZkKontoArtikelList.Add(item.Id, item);
                    }
                }

                // Rahmenverträge are read last; that method relies on the dictionary created by
                // Clear.
                ReadPositionenRahmenvertraege(man, beleg);
            }
            catch (Exception e)
            {
                // Logs the exception and rethrows it with throw, which keeps the original stack
                // trace; the cache may then be only partly filled.
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Stores the header values that BelegCalculatorGueltig later compares, including the
        /// address picked by the A1/A0 rule below.
        /// </summary>
        public void SetInitialWerte(Beleg beleg)
        {
            _initialBelegart = beleg.Belegart.Kennzeichen;
            _initialLieferbedingung = beleg.Lieferbedingung;
            _initialVersandart = beleg.Versand;
            _initialLiefertermin = beleg.Liefertermin;
            _initialKonto = beleg.A0Konto;
            _initialKontoGruppe = beleg.Kontogruppe;

            // A1 is used unless both A1Land and A1Postleitzahl are blank; for example, A1Land "DE"
            // with a blank A1Postleitzahl still takes the A1 pair, so the snapshot PLZ is blank.
            if (string.IsNullOrWhiteSpace(beleg.A1Land)
                && string.IsNullOrWhiteSpace(beleg.A1Postleitzahl))
            {
                _initialLand = beleg.A0Land;
                _initialPlz = beleg.A0Postleitzahl;
            }
            else
            {
                _initialLand = beleg.A1Land;
                _initialPlz = beleg.A1Postleitzahl;
            }
        }
        /// <summary>
        /// Resets all cached state; the try block only logs and rethrows.
        /// </summary>
        public void Clear()
        {
            try
            {
                // New instances replace the old ones, so dictionaries previously handed out by the
                // properties keep their old content.
                _zkBereicheList = new Dictionary<int, ZusatzkostenBereichItem>();
                _zkArtenList = new Dictionary<string, ZusatzkostenArtItem>();
                _zkKontoList = new Dictionary<int, ZusatzkostenKontoItem>();
                _zkKontoArtikelList = new Dictionary<int, ZusatzkostenKontoArtikelItem>();
                _zkKreditorAlleZonenList = new Dictionary<int, ZusatzkostenKreditorZonenItem>();
                _zkKreditorZonenList = new Dictionary<int, ZusatzkostenKreditorZonenItem>();
                _zkKreditorZonenPlzList = new Dictionary<int, ZusatzkostenKreditorZonenPlzItem>();
                _zkKreditorZonenPreislistenList = new Dictionary<int, ZusatzkostenKreditorZonenPreislistenItem>();
                _zkKreditorZonenPreislistenPosList = new Dictionary<int, ZusatzkostenKreditorZonenPreislistenPosItem>();
                _rahmenvertraegeList = new Dictionary<int, RahmenvertragItem>();

                _versender = string.Empty;

                _initialBelegart = string.Empty;
                _initialLieferbedingung = string.Empty;
                _initialVersandart = string.Empty;
                // DateTime.FromOADate(0) gives the OLE Automation base value, which no later Beleg
                // comparison is likely to match by chance.
                _initialLiefertermin = DateTime.FromOADate(0);
                _initialKonto = string.Empty;
                _initialKontoGruppe = string.Empty;
                _initialLand = string.Empty;
                _initialPlz = string.Empty;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Convenience overload that passes the Beleg's fields to the detailed check; a null Beleg
        /// throws ArgumentNullException.
        /// </summary>
        public bool BelegCalculatorGueltig(Beleg beleg1)
        {
            if (beleg1 == null)
                throw new ArgumentNullException("beleg1");

            return BelegCalculatorGueltig(beleg1.Belegart.Kennzeichen, beleg1.Lieferbedingung, beleg1.Versand, beleg1.Liefertermin,
                                            beleg1.A0Konto, beleg1.Kontogruppe,
                                            beleg1.A0Land, beleg1.A0Postleitzahl, beleg1.A1Land, beleg1.A1Postleitzahl);
        }

        /// <summary>
        /// Returns true only if every value still matches the snapshot, meaning the cached data can
        /// be reused for this Beleg; the first difference returns false.
        /// </summary>
        public bool BelegCalculatorGueltig(string belegKennzeichen, string lieferbedingung, string versandart, DateTime liefertermin,
                                            string a0Konto, string kontogruppe,
                                            string a0Land, string a0Postleitzahl, string a1Land, string a1Postleitzahl)
        {
            // Strings are compared case-insensitively with the invariant culture; two nulls count
            // as equal, while null and an empty string do not.
            if (!String.Equals(_initialBelegart, belegKennzeichen, StringComparison.InvariantCultureIgnoreCase))
                return false;
            if (!String.Equals(_initialLieferbedingung, lieferbedingung, StringComparison.InvariantCultureIgnoreCase))
                return false;
            if (!String.Equals(_initialVersandart, versandart, StringComparison.InvariantCultureIgnoreCase))
                return false;
            // Compares the exact DateTime value including time of day, so the same day with a
            // different time returns false.
            if (!DateTime.Equals(_initialLiefertermin, liefertermin))
                return false;
            if (!String.Equals(_initialKonto, a0Konto, StringComparison.InvariantCultureIgnoreCase))
                return false;
            if (!String.Equals(_initialKontoGruppe, kontogruppe, StringComparison.InvariantCultureIgnoreCase))
                return false;
            // Applies the same A1-or-A0 choice as SetInitialWerte, so switching the address source
            // makes the check fail unless the chosen values happen to be equal.
            if (string.IsNullOrWhiteSpace(a1Land)
                && string.IsNullOrWhiteSpace(a1Postleitzahl))
            {
                if (!String.Equals(_initialLand, a0Land, StringComparison.InvariantCultureIgnoreCase) ||
                    !String.Equals(_initialPlz, a0Postleitzahl, StringComparison.InvariantCultureIgnoreCase))
                    return false;
            }
            else
            {
                if (!String.Equals(_initialLand, a1Land, StringComparison.InvariantCultureIgnoreCase) ||
                    !String.Equals(_initialPlz, a1Postleitzahl, StringComparison.InvariantCultureIgnoreCase))
                    return false;
            }

            // All header fields match the snapshot.
            return true;
        }

        /// <summary>
        /// Filtert nach einer Kostenart die gültigen Preislistenpositionen heraus
        /// und findet zu jeder Zone, für die es eine Position gibt, die Preisliste
        /// mit dem spätesten gültig-ab-Datum aus ZusatzkostenKreditorZonenPreislistenPosList
        /// </summary>
        /// <param name="kostenart">String mit Kostenart</param>
        /// <returns>Gefilterte ZusatzkostenKreditorZonenPreislistenItem-Dictionary</returns>
        internal IDictionary<int, ZusatzkostenKreditorZonenPreislistenItem> GetBelegPreislisten(string kostenart)
        {
            IDictionary<int, ZusatzkostenKreditorZonenPreislistenItem> listtmp = new Dictionary<int, ZusatzkostenKreditorZonenPreislistenItem>();

            try
            {
                // iteriere durch Positionen und wähle nach KostenArt-Key aus
                IDictionary<int, ZusatzkostenKreditorZonenPreislistenPosItem> zkKreditorZonenPreislistenPosListTmp
                                    = ZkKreditorZonenPreislistenPosList
                                        .Where(x => x.Value.Kostenart == kostenart)
                                       .ToDictionary<KeyValuePair<int, ZusatzkostenKreditorZonenPreislistenPosItem>,
                                                     int,
                                                     ZusatzkostenKreditorZonenPreislistenPosItem>(p => p.Value.Id, p => p.Value);
                                    
                // No position has this Kostenart (compared with ==, so case-sensitive), so an
                // empty dictionary is returned.
                if (zkKreditorZonenPreislistenPosListTmp.Count == 0)
                    return listtmp;

                // iteriere durch Preislisten und selektiere, die nach GültigVon-Datum und Pos-Liste gültig sind
                IDictionary<int, ZusatzkostenKreditorZonenPreislistenItem> idfiltered = ZkKreditorZonenPreislistenList
                                        .Where(x => (x.Value.GueltigVon <= _initialLiefertermin ||
                                                     !x.Value.GueltigVon.IsValidDate()) &&
                                                    zkKreditorZonenPreislistenPosListTmp.Any(entry =>
                                                                      entry.Value.PreislistenId == x.Value.Id))
                                        .ToDictionary<KeyValuePair<int, ZusatzkostenKreditorZonenPreislistenItem>,
                                                      int,
                                                      ZusatzkostenKreditorZonenPreislistenItem>(p => p.Value.Id, p => p.Value);

                // A single valid list needs no per-zone selection and is returned as it stands.
                if (idfiltered.Count == 1)
                    return idfiltered;

                // suche für jede ZoneId die aktuelle Preisliste (nach ZoneId, GültigVon-Datum ,absteigend)
                // siehe bisher ZkKreditorZonenPreislistenList (Datenmenge für Preislisten im Beleg)
                IDictionary<int, ZusatzkostenKreditorZonenPreislistenItem> listFiltered = idfiltered
                                        .OrderBy(entry => entry.Value.ZonenId)
                                        .ThenBy(entry => entry.Value.Gruppe)
                                        .ThenByDescending(entry => entry.Value.GueltigVon)
                                        .ToDictionary<KeyValuePair<int, ZusatzkostenKreditorZonenPreislistenItem>,
                                                      int,
                                                      ZusatzkostenKreditorZonenPreislistenItem>(p => p.Value.Id, p => p.Value);

                // Tracks the previous (ZonenId, Gruppe) pair; after sorting, the first entry of
                // each pair has the latest GueltigVon.
                int lastZonenId = 0;
                string lastZonenGruppe = "";

                // Example: zone 5, group "A" with valid-from T2 and T1, where T2 is later than T1;
                // after sorting, T2 comes first and is added, and the T1 entry is skipped because
                // its pair matches.
                foreach (ZusatzkostenKreditorZonenPreislistenItem item in listFiltered.Values)
                {
                    // Gruppe is compared ordinally and case-sensitively, so "A" and "a" count as
                    // different groups.
                    if (item.ZonenId == lastZonenId
                        && string.Equals(item.Gruppe, lastZonenGruppe))
                        continue;

                    listtmp.Add(item.Id, item);
                    lastZonenId = item.ZonenId;
                    lastZonenGruppe = item.Gruppe;
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }

            // Empty if idfiltered was empty; otherwise holds one price list per zone and group
            // pair.
            return listtmp;
        }
        /// <summary>
        /// Collects the distinct Rahmenverträge referenced by the Beleg's article positions.
        /// </summary>
        internal void ReadPositionenRahmenvertraege(Mandant man, Beleg beleg)
        {
            try
            {
                // Emptied first, so a repeated call does not keep entries from an earlier Beleg.
                _rahmenvertraegeList.Clear();

                // mit OfficeLine-Prof/-Prem (und DE oder EN) gibt es Rahmenverträge
                if (!Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(LicenseOptionsWawi.OlRahmenvertrag))
                    return;

                // Positions other than Artikelposition are skipped.
                foreach (BelegPosition belegPos in beleg.Positionen)
                {
                    if (belegPos.Positionstyp != Positionstyp.Artikelposition)
                        continue;
                    
                    // Only IDs greater than zero count as a reference; zero or a negative value
                    // means the position has no Rahmenvertrag.
                    int rvId = BasicFunctions.GetPositionRahmenvertragId(belegPos);
                    if (rvId > 0)
                    {
                        RahmenvertragItem rahmenvertragItem = RahmenvertragData.Get(man, rvId);
                        // Several positions can share one Rahmenvertrag; the ContainsKey check
                        // stores it once, and a null lookup result is ignored.
                        if (rahmenvertragItem != null
                            && !RahmenvertraegeList.ContainsKey(rahmenvertragItem.Id))
                            RahmenvertraegeList.Add(rahmenvertragItem.Id, rahmenvertragItem);            
                    }
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }
        #endregion
    }
}
