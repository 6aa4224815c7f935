// Stand-in for the Renlarex host: process (Vorgang) functions of the document engine (Renlarex.OfficeLine.Wawi.BelegBasic.BelegVorgang).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public static class BelegVorgang
    {
        private static string Table(Erfassungsart e) => e == Erfassungsart.Verkauf ? "ELBELORVKVorgaenge" : "ELBELOREKVorgaenge";

        /// <summary>Marks the process as fulfilled (GGErfuellt -1) or open (0).</summary>
        public static void SetErfuellt(Mandant man, Erfassungsart erfassungsart, int vorId, bool erfuellt)
        {
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "UPDATE " + Table(erfassungsart) + " SET GGErfuellt = @e WHERE Mandant = @m AND VorID = @v";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "e", (short)(erfuellt ? -1 : 0));
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "v", vorId);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>Number of sales documents of the process whose type has a balance statistic.</summary>
        public static int VKAnzahlBelegeVorgangGG(Mandant man, int vorId) =>
            man.MainDevice.Lookup.RowCount("*", "KHKVKBelege b INNER JOIN KHKVKBelegeVorgaenge v ON v.Mandant = b.Mandant AND v.BelID = b.BelID INNER JOIN KHKVKBelegarten a ON a.Kennzeichen = b.Belegkennzeichen",
                "b.Mandant = " + man.Id + " AND v.VorID = " + vorId + " AND a.GG <> 0");
    }
}
