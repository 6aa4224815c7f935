/*
 * Reads, upserts and deletes ELBELORDruckbelegeKennzeichen rows through one shared five-column key
 * clause, and writes the print process number onto document rows. Save can delete the existing row
 * before the upsert, then stores the process number on the ELBELOR purchase or sales document.
 * SetKennzeichenGedruckt updates the KHK document table when printing happens.
 */
using belnetor.Shared.Data;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Integration.Print
{
    /// <summary>
    /// Row access for ELBELORDruckbelegeKennzeichen, keyed by client, document, capture type, print
    /// document and report name.
    /// </summary>
    public static class DruckbelegKennzeichenData
    {
        /// <summary>
        /// Get, the upsert and Delete use the same clause, so they address the same row. Save
        /// passes the item itself as parameters, so these parameter names must match
        /// DruckbelegKennzeichen properties.
        /// </summary>
        private const string _clause = "Mandant = @Mandant and BelID = @BelID and Typ = @Typ and Druckbeleg = @Druckbeleg and BerichtName = @BerichtName";

        public static DruckbelegKennzeichen Get(Mandant mandant, int belId, Erfassungsart erfassungsart, int druckbelegTAN, string berichtName)
        {
            string statement = $"select * from ELBELORDruckbelegeKennzeichen with (readuncommitted) where {_clause}";
            return mandant.MainDevice.QueryFirstOrDefault<DruckbelegKennzeichen>(statement,
                new
                {
                    Mandant = mandant.Id,
                    BelID = belId,
                    Typ = erfassungsart,
                    Druckbeleg = druckbelegTAN,
                    BerichtName = berichtName
                });
        }

        public static void Save(Mandant mandant, int druckprozessTAN, DruckbelegKennzeichen item, bool overwrite)
        {
            // With overwrite, the existing row is removed first, so the upsert always inserts a
            // fresh row.
            if (overwrite) Delete(mandant, item);
            var statement = SqlBuilder.GetSqlUpsertString<DruckbelegKennzeichen>(
                mandant.MainDevice.RealConnection(),
                mandant.MainDevice.RealTransaction(),
                "ELBELORDruckbelegeKennzeichen", _clause);
            mandant.MainDevice.Execute(statement, item);
            // Type 4100 selects the purchase table; any other type selects sales. For example, Typ
            // 4000 updates ELBELORVKBelege.
            var erfassungsart = item.Typ == 4100 ? "EK" : "VK";
            statement = $"update ELBELOR{erfassungsart}Belege set Druckprozess = @druckprozessTAN where Mandant = @Mandant and BelID = @BelID";
            mandant.MainDevice.Execute(statement, new
            {
                Mandant = mandant.Id,
                druckprozessTAN,
                BelID = item.BelID
            });
        }

        public static void Delete(Mandant mandant, DruckbelegKennzeichen item)
        {
            mandant.MainDevice.Execute($"delete from ELBELORDruckbelegeKennzeichen where {_clause}", new
            {
                Mandant = mandant.Id,
                BelID = item.BelID,
                Typ = item.Typ,
                Druckbeleg = item.Druckbeleg,
                BerichtName = item.BerichtName
            });
        }

        /// <summary>
        /// Findet beim tatsächlichen Ausdruck statt.
        /// </summary>
        public static void SetKennzeichenGedruckt(Mandant mandant, int belegHandle, Erfassungsart erfassungsart, int druckprozess)
        {
            // A capture type of 0 updates nothing.
            if (erfassungsart == 0) return;
            var belegtypTable = (int)erfassungsart == 4100 ? "KHKEKBelege" : "KHKVKBelege";

            // Sets Status to 2 and stores the process number on the document with that BelID.
            string statement = @$"update {belegtypTable} set [Status] = 2, Druckprozess = @druckprozess where Mandant = @Mandant and BelID = @belegHandle";

            mandant.MainDevice.Execute(statement, new
            {
                Mandant = mandant.Id,
                belegHandle = belegHandle,
                druckprozess = druckprozess
            });
        }
    }
}
