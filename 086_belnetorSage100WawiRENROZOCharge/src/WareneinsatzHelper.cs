/*
 * Keeps Wareneinsatz batch data up to date in two steps. RefreshWareneinsatzPps with a
 * Rueckmeldung records the feedback's document handle and its article, variant and batch keys as a
 * Pps entry, but only for feedback types mapped to Start or Freigabe. RefreshWareneinsatzPps with
 * only a Mandant later reads the unprocessed Pps entries and rebuilds WareneinsatzChargen data for
 * their BelIDs in groups. Each group is marked processed once its rebuild is done. The database
 * calls sit in try blocks that log exceptions through TraceLog and rethrow them.
 */
using belnetor.RENROZO;
using belnetor.RENROZO.Chargen;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen
{
    public static class WareneinsatzHelper
    {
        #region Refresh WareneinsatzPps
        
        /// <summary>
        /// Refresh Wareneinsatz PPS.
        /// </summary>
        public static void RefreshWareneinsatzPps(Mandant mandant)
        {
            try
            {
                IEnumerable<WareneinsatzPpsItem> belIdItems = WareneinsatzPpsData.GetUnverarbeitet(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, WareneinsatzPpsType.Pps);

                HashSet<int> belIds = new HashSet<int>(belIdItems.Select(c => c.BelID)
                                                                 .Distinct());

                // The ids are grouped by SplitHashSet with 1000 as the size argument, so each
                // Rebuild and UpdateVerarbeitet call works on one group.
                var splits = belnetor.RENROZO.Helpers.BasicFunctions.SplitHashSet(belIds, 1000);

                foreach (var s in splits)
                {
                    // Rebuild runs before the group is marked processed. If it throws, the loop
                    // stops, that group and the remaining ones stay unprocessed, and groups
                    // already handled stay marked.
                    RefreshWareneinsatz(mandant, new HashSet<int>(s));
                    WareneinsatzPpsData.UpdateVerarbeitet(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, WareneinsatzPpsType.Pps, s.ToArray());
                }
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Refresh Wareneinsatz PPS.
        /// </summary>
        public static void RefreshWareneinsatzPps(Mandant mandant, Rueckmeldung rueckmeldung)
        {
            // Feedback types outside the mapping return without saving anything.
            WareneinsatzChargePpsRueckmeldungTyp rueckmeldungTyp = GetWareneinsatzChargePpsRueckmeldungTyp(rueckmeldung.RueckmeldungTyp);
            if (rueckmeldungTyp == WareneinsatzChargePpsRueckmeldungTyp.None)
                return;

            try
            {
                HashSet<string> keyValues = GetRueckmeldungKeyValues(rueckmeldung);

                // An empty key set is still passed to Save when the feedback has no storage
                // entries.
                WareneinsatzPpsData.Save(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, rueckmeldung.BelegHandle, WareneinsatzPpsType.Pps, keyValues);
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region Helper

        /// <summary>
        /// Refresh WAreneinsatz.
        /// </summary>
        private static void RefreshWareneinsatz(Mandant mandant, HashSet<int> belIds)
        {
            try
            {
                // Both boolean flags are passed as true, and the employee number is looked up from
                // the current user's name.
                WareneinsatzChargenData.Rebuild(
                    mandant.MainDevice.RealConnection(), 
                    mandant.MainDevice.RealTransaction(), 
                    mandant.Id, belIds, true, 
                    mandant.GetMitarbeiternummer(mandant.Benutzer.Name), true);
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Get Rueckmeldung Key Values.
        /// </summary>
        private static HashSet<string> GetRueckmeldungKeyValues(Rueckmeldung rueckmeldung)
        {
            HashSet<string> hashSet;
            // Null or empty Lagerplaetze give an empty set.
            if (rueckmeldung.Lagerplaetze == null || rueckmeldung.Lagerplaetze.Count == 0)
            {
                hashSet = new HashSet<string>();
            }
            else
            {
                hashSet = new HashSet<string>();

                try
                {
                    // Keys join article number, variant handle and batch with "::", so article
                    // "A1", handle 5 and batch "C7" give "A1::5::C7". A storage entry with a null
                    // ChargenCollection adds nothing, and duplicate batches collapse into one key.
                    string prefix = rueckmeldung.Artikelnummer + "::" + rueckmeldung.AuspraegungsHandle + "::";

                    hashSet.UnionWith(rueckmeldung.Lagerplaetze.SelectMany(lp => lp.ChargenCollection ?? Enumerable.Empty<ChargenEintrag>()).Select(c => prefix + c.Charge));
                }
                catch (Exception ex)
                {
                    belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                    throw;
                }
            }

            return hashSet;
        }

        /// <summary>
        /// Get Wareneinsatz Charge Pps Rueckmeldung Type.
        /// </summary>
        private static WareneinsatzChargePpsRueckmeldungTyp GetWareneinsatzChargePpsRueckmeldungTyp(short rueckmeldungTyp)
        {
            // Feedback types 6 and 7 both map to Start, 2 maps to Freigabe, and any other value
            // maps to None.
            return rueckmeldungTyp switch
            {
                6 => WareneinsatzChargePpsRueckmeldungTyp.Start,
                7 => WareneinsatzChargePpsRueckmeldungTyp.Start,
                2 => WareneinsatzChargePpsRueckmeldungTyp.Freigabe,
                _ => WareneinsatzChargePpsRueckmeldungTyp.None,
            };
        }

        #endregion
    }
}
