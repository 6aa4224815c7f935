/*
 * Keeps reservation records for production order (Fertigungsauftrag) lines in step with the
 * abaReservierungen table, and caches each line's list on the line itself. Save first removes the
 * records of deleted lines. It then gathers every line's cached or freshly loaded list, rewrites
 * its keys and drops the records of lines that no longer exist. Last, it writes everything and
 * refreshes each line's second "loaded" snapshot. Load, Get and GetLoaded fill both per-line
 * slots: the working list and an independent clone stored with the true flag. Set and UpdateKeys
 * keep the keys and the document's change stamp current when a caller replaces a line's list.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Reservierung.Data
{
    using Reservierung = belnetor.Sage100.Integration.Reservierung.Items.Reservierung;
    public static class ReservierungDataPpsFa
    {
        /// <summary>
        /// Marks or unmarks records as deleted instead of removing them. A belPosId of 0 or less
        /// widens the update to every line of the document. Unlike Delete, there is no guard
        /// against belId 0.
        /// </summary>
        public static void UpdateGeloescht(Mandant man, int belId, int belPosId, bool delete)
        {
            var sql = @"UPDATE abaReservierungen Set IstGeloescht = @IstGeloescht WHERE Mandant = @Mandant AND BelId = @BelId AND Type IN @Types";
            if (belPosId > 0) sql += " AND BelPosId = @BelPosId";
            // The flag is written as -1 for deleted and 0 for not deleted, and only records of
            // types 70 and 80 are touched.
            var prm = new { Mandant = man.Id, BelId = belId, BelPosId = belPosId, IstGeloescht = delete ? -1 : 0, Types = new[] { 70, 80 } };
            GenericDeviceDapper.Execute(man.MainDevice, sql, prm);
        }

        public static void Delete(Mandant man, int belId, int belPosId)
        {
            // A zero document id would match records with no document, so the method does nothing
            // in that case.
            if (belId == 0)
                return;
            var sql = @"DELETE FROM abaReservierungen WHERE Mandant = @Mandant AND BelId = @BelId AND Type IN @Types";
            // Without a positive line id the DELETE covers all records of the document with those
            // types.
            if (belPosId > 0) sql += " AND BelPosId = @BelPosId";
            var prm = new { Mandant = man.Id, BelId = belId, BelPosId = belPosId, Types = new[] { 70, 80 } };
            GenericDeviceDapper.Execute(man.MainDevice, sql, prm);
        }

        /// <summary>
        /// Removes records of this document whose (Mandant, BelID, BelPosID) has no matching row in
        /// ELBELORPpsFaBelegePositionen, so only existing lines keep reservations.
        /// </summary>
        public static void DeleteNotExistingPositionen(Mandant man, int belId)
        {
            if (belId == 0)
                return;
            var sql = "DELETE FROM abaReservierungen WHERE Mandant = @Mandant AND BelId = @BelId AND Type IN @Types";
            sql += " AND (NOT EXISTS " + "(SELECT 1 FROM ELBELORPpsFaBelegePositionen";
            sql += " WHERE ELBELORPpsFaBelegePositionen.Mandant = abaReservierungen.Mandant AND ELBELORPpsFaBelegePositionen.BelID = abaReservierungen.BelID AND ELBELORPpsFaBelegePositionen.BelPosID = abaReservierungen.BelPosID ";
            sql += " ))";
            var prm = new { Mandant = man.Id, BelId = belId, Types = new[] { 70, 80 } };
            GenericDeviceDapper.Execute(man.MainDevice, sql, prm);
        }

        public static void Save(Mandant man, Beleg faBeleg)
        {
            // Only orders that have been scheduled (eingelastet) have their reservations
            // persisted; for any other order Save does nothing.
            if (!faBeleg.IstEingelastet)
                return;
            // PositionenDeleted is read as a list with 1-based indices. Each entry that parses as
            // an int is treated as a line handle whose records are deleted. Entries that do not
            // parse are skipped.
            for (var i = 1; i <= Expression.Count(faBeleg.PositionenDeleted); i++)
            {
                int bpHandle;
                if (int.TryParse(Expression.Parse(faBeleg.PositionenDeleted, (short)i), out bpHandle))
                    Delete(man, faBeleg.BelegHandle, bpHandle);
            }
            var allResList = new ReservierungenList();
            foreach (var belPos in faBeleg.BelegPositioneneWithReservierung())
            {
                // Get returns the cached list when one exists, so edits made through Set are what
                // gets saved.
                var resList = Get(man, belPos);
                // Typ immer auf Fertigung setzen
                foreach (Reservierung res in resList) res.Type = DispositionsTyp.Fertigung;
                // The first record's article is compared with the line's resource number. If the
                // line now points to another resource, its stored records and cache are discarded.
                // The line then contributes an empty list.
                if (resList.Count > 0 && resList[0].Artikelnummer != belPos.RessourceNummer)
                {
                    ClearReservierungen(man, faBeleg, belPos);
                    resList.Clear();
                }
                UpdateKeys(man, faBeleg, belPos, resList);
                allResList.AddRange(resList);
            }
            // This runs after the per-line loop, so records of lines that no longer exist in
            // ELBELORPpsFaBelegePositionen are removed before the remaining list is written.
            DeleteNotExistingPositionen(man, faBeleg.BelegHandle);
            // All lines are written in one call after the deletions above. Records removed by
            // DeleteNotExistingPositionen are therefore not lost from allResList.
            ReservierungData.Save(man, allResList);
            // Refreshing the snapshot afterwards makes the saved state the new baseline for
            // GetLoaded.
            ResetReservierungenLoaded(faBeleg);
        }

        public static ReservierungenList Load(Mandant man, Beleg beleg)
        {
            // Loads all manufacturing records of the document once, then distributes them to lines
            // by BelPosId. A line with no records gets an empty list, so HatReservierungenPps
            // treats it as loaded.
            var all = ReservierungData.GetList(man, DispositionsTyp.Fertigung, beleg.BelegHandle);
            foreach (var belPos in beleg.Positionen)
            {
                var rl = new ReservierungenList();
                foreach (var res in all)
                    if (res.BelPosId == belPos.BelegPositionsHandle)
                        rl.Add(res);
                ReservierungsFunctions.SetReservierungenPps(belPos, rl);
                // The snapshot is a clone, so later edits to the working list do not change it.
                ReservierungsFunctions.SetReservierungenPps(belPos, rl.Clone(), true);
            }
            return all;
        }

        public static ReservierungenList Load(Mandant man, BelegPosition belPos)
        {
            // Queries by line handle alone, passing 0 for the document id, and always reloads,
            // replacing any cached list.
            var all = ReservierungData.GetList(man, DispositionsTyp.Fertigung, 0, belPos.BelegPositionsHandle);
            ReservierungsFunctions.SetReservierungenPps(belPos, all);
            ReservierungsFunctions.SetReservierungenPps(belPos, all.Clone(), true);
            return all;
        }

        public static ReservierungenList Get(Mandant man, BelegPosition belPos)
        {
            // Only goes to the database when the line has no cached list. Otherwise the cached
            // working list is returned unchanged.
            if (ReservierungsFunctions.HatReservierungenPps(belPos))
                return ReservierungsFunctions.GetReservierungenPps(belPos);
            var all = ReservierungData.GetList(man, DispositionsTyp.Fertigung, 0, belPos.BelegPositionsHandle);
            ReservierungsFunctions.SetReservierungenPps(belPos, all);
            ReservierungsFunctions.SetReservierungenPps(belPos, all.Clone(), true);
            return all;
        }

        internal static void ClearReservierungen(Mandant man, Beleg beleg, BelegPosition belPos)
        {
            // Database deletion happens only for lines that already have a persisted handle. New
            // lines just get their cache reset. Both the manufacturing and the stock-withdrawal
            // records are removed.
            if (belPos.BelegPositionsHandle > 0)
            {
                ReservierungData.Delete(man, DispositionsTyp.Fertigung, beleg.BelegHandle, belPos.BelegPositionsHandle);
                ReservierungData.Delete(man, DispositionsTyp.Lagerentnahme, beleg.BelegHandle, belPos.BelegPositionsHandle);
            }
            ReservierungsFunctions.SetReservierungenPps(belPos, new ReservierungenList());
            ReservierungsFunctions.SetReservierungenPps(belPos, new ReservierungenList(), true);
        }

        internal static void ResetReservierungenLoaded(Beleg faBeleg)
        {
            // Lines without a cached list are skipped, so no snapshot is created for lines that
            // were never loaded.
            foreach (var belPos in faBeleg.Positionen.Where(p => ReservierungsFunctions.HatReservierungenPps(p)))
            {
                ResetReservierungenLoaded(belPos);
            }
        }

        internal static void ResetReservierungenLoaded(BelegPosition faBelpos)
        {
            var faReslist = ReservierungsFunctions.GetReservierungenPps(faBelpos);
            // A null list stays null through the null-conditional clone.
            ReservierungsFunctions.SetReservierungenPps(faBelpos, faReslist?.Clone(), true);
        }

        /// <summary>
        /// Returns the snapshot slot rather than the working list. If the line is not cached yet,
        /// Get is called first only to fill both slots.
        /// </summary>
        internal static ReservierungenList GetLoaded(Mandant man, BelegPosition belPos)
        {
            if (!ReservierungsFunctions.HatReservierungenPps(belPos))
                Get(man, belPos);
            return ReservierungsFunctions.GetReservierungenPps(belPos, true);
        }

        public static void Set(Mandant man, Beleg beleg, BelegPosition belPos, ReservierungenList resList)
        {
            // Keys are stamped before caching so the list can be saved later even if the document
            // or line has only an internal handle.
            UpdateKeys(man, beleg, belPos, resList);
            ReservierungsFunctions.SetReservierungenPps(belPos, resList);
            ReservierungsFunctions.SetChargenInfotextPps(man, beleg, belPos);
            // Updating the change stamp marks the document as modified.
            beleg.GeaendertAm = DateTime.Now;
            beleg.GeaendertVon = man.MainDevice.UserName;
        }

        public static void Einlasten(Mandant man, Beleg faBeleg)
        {
            // Both checks read mandant properties as booleans. The first gates the whole method
            // and the second gates the creation of the records below.
            if (!ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250209327))) return;
            // Fuer einzulastende Ressource Reservierungen erzeugen falls es keine gibt
            if (ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250204123)))
            {
                var charge = faBeleg.Charge2Produce();
                // Without a charge (batch) for the produced item no records are created.
                if (string.IsNullOrWhiteSpace(charge))
                    return;
                var resList = new ReservierungenList();
                // Only causers with VerursacherTyp 0 are considered. Each is treated as a sales
                // line handle, looked up in KHKVKBelegePositionen.
                foreach (var b in faBeleg.VerursacherCollection.Where(v =>
                    v.VerursacherTyp == 0))
                {
                    var resList2 = ReservierungData.GetList(man, DispositionsTyp.Bestellung,
                        0, b.VerursacherHandle);
                    // A causer line that already has any order (Bestellung) reservation is left
                    // alone, so repeated calls do not duplicate records.
                    if (resList2.Count > 0)
                        continue;
                    var where = string.Format("Mandant = {0} AND BelPosID = {1}", man.Id, b.VerursacherHandle);
                    // Creates a positive reservation of the produced article and charge for the
                    // causer line. BelID and VorPosID are read from that sales line, and the
                    // delivery date is the order's planned start.
                    var res = new Reservierung(man)
                    {
                        Mandant = man.Id,
                        Ablaufdatum = ExpirationCalculator.GetExpirationDate(man, DateTime.Now),
                        Artikelnummer = faBeleg.Artikelnummer,
                        AuspraegungId = faBeleg.AuspraegungsHandle,
                        BelId = man.MainDevice.Lookup.GetInt32("BelID", "KHKVKBelegePositionen", where),
                        BelPosId = b.VerursacherHandle,
                        BelPosStId = b.VerursacherSubHandle,
                        Charge = charge,
                        ReservierungWirkung = ReservierungWirkung.Positiv,
                        Type = DispositionsTyp.Bestellung,
                        MengeBasis = b.MengeBasis,
                        MengeLager = b.Menge,
                        StatusBenutzer = man.Benutzer.Name,
                        StatusDatum = DateTime.Now,
                        VorPosId = man.MainDevice.Lookup.GetInt32("VorPosID", "KHKVKBelegePositionen", where),
                        Liefertermin = faBeleg.SollStarttermin,
                    };
                    resList.Add(res);
                }
                ReservierungData.Save(man, resList);
            }
        }

        [Obsolete("Method is deprecated, please use ReservierungsFunctions.SetChargenInfotextPps instead.", true)]
        private static void UpdateDimensionText(Mandant man, BelegPosition belPos, ReservierungenList resList)
        {
            if (!ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250209338))) return;
            if (belPos.Dimensionstext.IndexOf("Charge:", StringComparison.InvariantCulture) > 0)
                belPos.Dimensionstext = belPos.Dimensionstext.Substring(0, belPos.Dimensionstext.IndexOf("Charge:", StringComparison.InvariantCulture));
            // Eine Charge bei den Ressourcen eintragen
            foreach (var r in resList.Where(r => r.MengeBasis > 0 && !string.IsNullOrWhiteSpace(r.Charge)))
            {
                belPos.Dimensionstext = belPos.Dimensionstext.Trim() + " Charge: " + r.Charge;
            }
        }

        /// <summary>
        /// Rewrites each record in place so it belongs to this document and line as a manufacturing
        /// record. Type and VorPosId are forced, and user and time are restamped.
        /// </summary>
        public static void UpdateKeys(Mandant man, Beleg faBeleg, BelegPosition belPos, ReservierungenList resList)
        {
            foreach (var res in resList)
            {
                res.Mandant = man.Id;
                res.Type = DispositionsTyp.Fertigung;
                // Falls back to the internal handle when the persisted one is not positive. For
                // example, an unsaved order with BelegHandle 0 and BelegHandleIntern 17 yields
                // BelId 17. The same applies to BelPosId on the next line.
                res.BelId = faBeleg.BelegHandle > 0 ? faBeleg.BelegHandle : faBeleg.BelegHandleIntern;
                res.BelPosId = belPos.BelegPositionsHandle > 0 ? belPos.BelegPositionsHandle : belPos.BelegPositionsHandleIntern;
                res.VorPosId = 0;
                res.StatusBenutzer = man.Benutzer.Name;
                res.StatusDatum = DateTime.Now;
                res.Liefertermin = faBeleg.SollStarttermin;
            }
        }
    }
}
