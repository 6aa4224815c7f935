/*
 * Reads, saves and deletes analysis characteristic rows in abaAnalysenMerkmale, always filtered by
 * the client's Mandant, and builds the value list for a characteristic's combo box. Save gives a
 * new item an ID from ChargeDataFunctions.GetChargenTan on the device's current connection and
 * transaction before it writes the row. For combo boxes, GetAnalysenMerkmaleDataReference either
 * splits a custom source string or reads group entries through GetGruppenkennzeichenReader.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
    public static class AnalysenMerkmaleData
    {
        private const string Table = "abaAnalysenMerkmale";

        public static IList<AnalysenMerkmaleItem> Get(Mandant man)
        {
            const string sql = @"SELECT * FROM abaAnalysenMerkmale with (readuncommitted) WHERE Mandant = @Mandant";

            return man.MainDevice.Query<AnalysenMerkmaleItem>(sql, new { Mandant = man.Id }).ToList();
        }

        public static AnalysenMerkmaleItem Get(Mandant man, int merkmalId)
        {
            const string sql = @"SELECT * FROM abaAnalysenMerkmale with (readuncommitted) WHERE Mandant = @Mandant AND MerkmalID = @MerkmalID";

            return man.MainDevice.QueryFirstOrDefault<AnalysenMerkmaleItem>(sql, new { Mandant = man.Id, MerkmalID = merkmalId });
        }

        public static void Save(Mandant man, AnalysenMerkmaleItem item)
        {
            // A MerkmalID of zero or less marks an item that has not been saved yet, so it gets a
            // new ID first; the save statement's where clause matches on that ID.
            if (item.MerkmalID <= 0)
                item.MerkmalID = ChargeDataFunctions.GetChargenTan(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, man.Id, 1);

            const string where = @"Mandant = @Mandant AND MerkmalID = @MerkmalID";
            var sql = SqlBuilder.GetSqlSaveString<AnalysenMerkmaleItem>(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), Table, where, null, null, true);

            man.MainDevice.Execute(sql, item);
        }

        public static void Delete(Mandant man, AnalysenMerkmaleItem item)
        {
            // Both Mandant and MerkmalID are bound from the item's own properties, so the item
            // must carry its Mandant.
            const string sql = @"DELETE FROM abaAnalysenMerkmale WHERE Mandant = @Mandant AND MerkmalID = @MerkmalID";

            man.MainDevice.Execute(sql, item);
        }

        public static IList<string> GetAnalysenMerkmaleDataReference(Mandant man, AnalysenMerkmaleItem item, string separator)
        {
            IList<string> data = new List<string>();
            // If the item or its ComboBoxMode is null, the result is an empty list. Any mode
            // without a case below also returns an empty list.
            if (item?.ComboBoxMode == null)
                return data;

            switch (item.ComboBoxMode)
            {
                case ChargenAnalysenEnum.AnalysenComboboxModes.Custom:
                    // The result is a fixed-size array; for example, "A;B" gives two entries, and
                    // an empty source gives one empty entry.
                    data = item.ComboBoxSource.Split(';');
                    break;

                case ChargenAnalysenEnum.AnalysenComboboxModes.Gruppenkennzeichen_Lieferant:
                case ChargenAnalysenEnum.AnalysenComboboxModes.Gruppenkennzeichen_Kunde:
                {
                    using IGenericReader reader = GetGruppenkennzeichenReader(man, ConversionHelper.ToInt32(item.ComboBoxSource), false);
                    while (reader.Read())
                    {
                        var text = reader.GetString("Gruppe");
                        // With a separator of " - ", a row G1/Nord yields "G1 - Nord"; a blank or
                        // whitespace-only separator yields just "G1".
                        if (!string.IsNullOrWhiteSpace(separator))
                            text += $"{separator}{reader.GetString("Bezeichnung")}";
                        data.Add(text);
                    }

                    break;
                }
            }

            return data;
        }

        private static IGenericReader GetGruppenkennzeichenReader(Mandant man ,int typ, bool orderByBezeichnung)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT Gruppe, Bezeichnung FROM ELBELORGruppen with (readuncommitted) WHERE Mandant = @Mandant AND Typ = @Typ");
            // The only caller passes false, so entries come sorted by Gruppe.
            sb.Append(orderByBezeichnung ? " ORDER BY Bezeichnung" : " ORDER BY Gruppe");

            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString());
            cmd.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd.AppendInParameter("Typ", typeof(int), typ);

            return cmd.ExecuteReader();
        }
    }
}
