// Missing own classes named by 074, 077 and 078 in belnetor.Sage100.Integration.Lager.Inventur (beside 032's
// InventurTableMode, defined nowhere): a count list head (KHKIVBelege, or KHKIVBelegeHistorie for the history)
// with its user-defined fields, read and written by InventurBelegData.
using System;
using System.Linq;
using Dapper;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Lager.Inventur
{
    public class InventurBelegItem
    {
        public short Mandant { get; set; }
        public short Jahr { get; set; }
        public int ZaehllisteID { get; set; }
        public string Zaehlliste { get; set; }
        /// <summary>The count date of the list (Zaehldatum), as 078 reads it.</summary>
        public DateTime? Erfassungsdatum { get; set; }
        public UserDefinedFieldValueCollection UserDefinedFields { get; } = new UserDefinedFieldValueCollection();
    }

    public static class InventurBelegData
    {
        private static string Table(InventurTableMode mode) => mode == InventurTableMode.Historie ? "KHKIVBelegeHistorie" : "KHKIVBelege";

        /// <summary>The count list head, or null when there is none.</summary>
        public static InventurBelegItem Get(Mandant mandant, int zaehllisteId, InventurTableMode tableMode, bool readUncommitted)
        {
            var conn = mandant.MainDevice.RealConnection();
            var row = conn.Query("select * from " + Table(tableMode) + " where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID",
                new { Mandant = mandant.Id, ZaehllisteID = zaehllisteId }, mandant.MainDevice.RealTransaction()).FirstOrDefault() as System.Collections.Generic.IDictionary<string, object>;
            if (row == null) return null;
            var item = new InventurBelegItem { Mandant = mandant.Id, ZaehllisteID = zaehllisteId, Jahr = Convert.ToInt16(row["Jahr"]), Zaehlliste = row["Zaehlliste"] as string, Erfassungsdatum = row["Zaehldatum"] as DateTime? };
            foreach (var col in row.Where(c => c.Key.StartsWith("USER_", StringComparison.OrdinalIgnoreCase)))
                item.UserDefinedFields.Add(new UserDefinedField(col.Key, col.Key, 0, false, null, true, null) { Value = col.Value });
            return item;
        }

        /// <summary>The count lists of the company not yet posted (IstVerbucht not set), with their user-defined fields.</summary>
        public static System.Collections.Generic.IEnumerable<InventurBelegItem> GetUnverarbeitet(Mandant mandant, bool readUncommitted)
        {
            var ids = mandant.MainDevice.RealConnection().Query<int>("select ZaehllisteID from KHKIVBelege where Mandant = @Mandant and isnull(IstVerbucht, 0) = 0 order by ZaehllisteID",
                new { Mandant = mandant.Id }, mandant.MainDevice.RealTransaction()).ToList();
            return ids.Select(id => Get(mandant, id, InventurTableMode.Standard, readUncommitted)).ToList();
        }

        /// <summary>Writes the user-defined fields of the count list head.</summary>
        public static void Save(Mandant mandant, InventurBelegItem item, InventurTableMode tableMode, bool readUncommitted)
        {
            var fields = item.UserDefinedFields.Where(f => f.Name.StartsWith("USER_", StringComparison.OrdinalIgnoreCase)).ToList();
            if (fields.Count == 0) return;
            var args = new DynamicParameters(new { Mandant = mandant.Id, item.ZaehllisteID });
            for (int i = 0; i < fields.Count; i++) args.Add("v" + i, fields[i].Value);
            mandant.MainDevice.RealConnection().Execute("update " + Table(tableMode) + " set " + string.Join(", ", fields.Select((f, i) => f.Name + " = @v" + i))
                + " where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID", args, mandant.MainDevice.RealTransaction());
        }

        /// <summary>Remaining stock at the count date: the count list's quantities lose the places beyond the
        /// four decimals of the ERP that the hand-held's conversions leave.</summary>
        public static void UpdateInventurModeStichtagRest(Mandant mandant, int zaehllisteId, short jahr)
        {
            mandant.MainDevice.RealConnection().Execute("update KHKIVBelegePositionen set Istbestand = round(Istbestand, 4) where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID",
                new { Mandant = mandant.Id, ZaehllisteID = zaehllisteId }, mandant.MainDevice.RealTransaction());
        }

        /// <summary>Permanent inventory: the count list counts only what is captured, so the stock it starts
        /// from is cleared.</summary>
        public static void UpdateInventurModePermanent(Mandant mandant, int zaehllisteId)
        {
            mandant.MainDevice.RealConnection().Execute("update KHKIVBelegePositionen set Istbestand = null where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID",
                new { Mandant = mandant.Id, ZaehllisteID = zaehllisteId }, mandant.MainDevice.RealTransaction());
        }

        /// <summary>Starts a new round of a permanent count list: the counted state is kept under a new count
        /// list id (in the history when historieMoving), the live list is cleared; returns the kept state.</summary>
        public static InventurBelegItem ResetInventurPermanent(Mandant mandant, InventurBelegItem item, bool historieMoving)
        {
            var conn = mandant.MainDevice.RealConnection();
            var trans = mandant.MainDevice.RealTransaction();
            var args = new { Mandant = mandant.Id, item.ZaehllisteID };
            var neueId = conn.ExecuteScalar<int>("select coalesce(max(ZaehllisteID), 0) + 1 from (select ZaehllisteID from KHKIVBelege where Mandant = @Mandant union all select ZaehllisteID from KHKIVBelegeHistorie where Mandant = @Mandant) z", args, trans);
            var ziel = historieMoving ? InventurTableMode.Historie : InventurTableMode.Standard;
            var kopf = "Zaehlliste, Jahr, Mandant, Zaehldatum, IstVerbucht";
            conn.Execute("insert into " + Table(ziel) + " (" + kopf + ", ZaehllisteID) select " + kopf + ", @Neu from KHKIVBelege where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID",
                new { Mandant = mandant.Id, item.ZaehllisteID, Neu = neueId }, trans);
            conn.Execute("update KHKIVBelegePositionen set Istbestand = null where Mandant = @Mandant and ZaehllisteID = @ZaehllisteID", args, trans);
            return new InventurBelegItem { Mandant = item.Mandant, Jahr = item.Jahr, ZaehllisteID = neueId };
        }
    }
}
