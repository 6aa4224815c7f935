/*
 * Rebuilds the batch usage hierarchy of one Mandant, either completely or only for changed
 * batches. A complete run deletes the hierarchy for both statuses, rebuilds the batch data, and
 * then rebuilds the In and Out hierarchies for all keys. An incremental run loads the changed
 * batches and rebuilds only the affected keys. ItemsIn and ItemsOut remember the keys already
 * processed, so each key is rebuilt at most once per instance. In always pairs with the Verbrauch
 * status and Out with the Word status.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen
{
    public class WareneinsatzHierarchieHelper
    {
        public WareneinsatzHierarchieHelper(Mandant mandant, int? timeout, bool rebuildComplete)
        {
            Mandant = mandant;
            // The optional timeout is passed unchanged to the hierarchy delete and rebuild calls.
            Timeout = timeout;
            RebuildComplete = rebuildComplete;

            Items = new List<WareneinsatzChargenItem>();
            ItemsOut = new List<string>();
            ItemsIn = new List<string>();
        }

        public Mandant Mandant { get; }
        public int? Timeout { get; }
        public bool RebuildComplete { get; }

        public List<WareneinsatzChargenItem> Items { get; set; }
        public List<string> ItemsOut { get; set; }
        public List<string> ItemsIn { get; set; }

        public void RebuildHierarchie()
        {
            if (RebuildComplete)
            {
                // Modul komplett erstellen
                WareneinsatzChargenHierarchieData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, null, WareneinsatzStatus.Verbrauch, Timeout);
                WareneinsatzChargenHierarchieData.Delete(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, null, WareneinsatzStatus.Word, Timeout);
                WareneinsatzChargenData.Rebuild(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, 0, true, Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name), RebuildComplete);

                // A null key asks for a rebuild over all batches. A failed rebuild raises an
                // exception so that the emptied hierarchy is not kept.
                if (!RebuildHierarchieIn(null)) throw new InvalidOperationException("Wareneinsatz-Historie (In) konnte nicht komplett erstellt werden.");
                if (!RebuildHierarchieOut(null)) throw new InvalidOperationException("Wareneinsatz-Historie (Out) konnte nicht komplett erstellt werden.");
            }
            else
            {
                // Changed batches are appended to Items, so a second incremental call on the same
                // instance adds them again; the processed-key lists keep those keys from being
                // rebuilt twice.
                Items.AddRange(WareneinsatzChargenData.GetGeaendert(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id));

                // A batch whose In status is Word has its In hierarchy rebuilt by its KeyValue.
                // Distinct keeps each key to a single pass.
                foreach (var keyValue in Items.Where(c => c.StatusWareneinsatzIn == WareneinsatzChargeStatus.Word).Select(c => c.KeyValue).Distinct())
                {
                    RebuildHierarchie(keyValue, WareneinsatzStatus.Verbrauch);
                }

                // The Out side uses WEKeyValue rather than KeyValue, and it is selected by the
                // batch's Out status.
                foreach (var keyValue in Items.Where(c => c.StatusWareneinsatzOut == WareneinsatzChargeStatus.Word).Select(c => c.WEKeyValue).Distinct())
                {
                    RebuildHierarchie(keyValue, WareneinsatzStatus.Word);
                }
            }
        }

        public bool RebuildHierarchieOut(string keyValue)
        {
            try
            {
                // The rebuild runs first and the processed status is refreshed only after it
                // succeeds. With a null key, both calls cover the whole Mandant.
                WareneinsatzChargenHierarchieData.RebuildWareneinsatzOut(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, keyValue, Timeout);
                WareneinsatzChargenData.RefreshStatusVerarbeitet(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, keyValue, Mandant.Benutzer.Name, WareneinsatzStatus.Word);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Any failure is logged and reported as false instead of thrown, so callers decide
                // whether it is fatal.
                return false;
            }

            return true;
        }

        public bool RebuildHierarchieIn(string keyValue)
        {
            try
            {
                WareneinsatzChargenHierarchieData.RebuildWareneinsatzIn(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, keyValue, Timeout);
                // The In side refreshes the processed status under Verbrauch, matching the status
                // used in its hierarchy deletes and lookups.
                WareneinsatzChargenData.RefreshStatusVerarbeitet(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, keyValue, Mandant.Benutzer.Name, WareneinsatzStatus.Verbrauch);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return false;
            }

            return true;
        }

        private void RebuildHierarchie(string keyValue, WareneinsatzStatus wareneinsatzStatus)
        {
            // The lookup returns the keys linked to this key in the hierarchy for the given
            // status.
            var keyValues = WareneinsatzChargenHierarchieData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, keyValue, wareneinsatzStatus).ToList();
            // With no linked keys found, the changed key itself is rebuilt, so a new batch still
            // gets its hierarchy.
            if (!keyValues.Any()) keyValues.Add(keyValue);

            foreach (string value in keyValues)
            {
                switch (wareneinsatzStatus)
                {
                    case WareneinsatzStatus.Verbrauch:
                        // A key already handled on this side is skipped. For example, two changed
                        // batches that share a linked key rebuild it only once.
                        if (ItemsIn.Contains(value)) continue;
                        if (!RebuildHierarchieIn(value)) TraceLog.Logger.Verbose("Wareneinsatz-Historie (In) für Charge " + value + " nicht aktualisiert.");
                        // A key is marked as handled even when its rebuild failed, so it is not
                        // retried in this run; the failure appears only in the verbose log.
                        ItemsIn.Add(value);
                        break;
                    case WareneinsatzStatus.Word:
                        if (ItemsOut.Contains(value)) continue;
                        if (!RebuildHierarchieOut(value)) TraceLog.Logger.Verbose("Wareneinsatz-Historie (Out) für Charge " + value + " nicht aktualisiert.");
                        ItemsOut.Add(value);
                        break;
                }
            }
        }
    }
}
