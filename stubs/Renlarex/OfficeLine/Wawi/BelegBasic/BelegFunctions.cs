// Stand-in for the Renlarex host: document functions (Renlarex.OfficeLine.Wawi.BelegBasic.BelegFunctions). Deleting the
// accounting (FiBu) side of a document removes its open items (the KHKOPHauptsatz/KHKOPNebensatz rows whose TAN is one of the FiBu handles)
// and the document's FiBu handle. A document is locked (BelegSperre) while another connection holds its write semaphore.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public static class BelegFunctions
    {
        /// <summary>A plain text as HTML: encoded, line breaks as &lt;br&gt;, in a &lt;p&gt; element.</summary>
        public static string AddHtmlTagToString(string text)
            => string.IsNullOrEmpty(text) ? string.Empty : "<p>" + System.Net.WebUtility.HtmlEncode(text).Replace("\r\n", "<br>").Replace("\n", "<br>") + "</p>";

        /// <summary>True when another connection holds the document's write lock (semaphore "Beleg (VK)"/"Beleg (EK)", key = BelID).</summary>
        public static bool BelegSperre(Mandant man, Erfassungsart erfassungsart, int belId)
        {
            using (var sema = man.MultiUserServiceMain.AquireSemaphore(erfassungsart == Erfassungsart.Einkauf ? "Beleg (EK)" : "Beleg (VK)", belId.ToString(), Renlarex.Core.MultiUser.SemaphoreLockMode.Write))
                return sema.Failed;
        }

        public static bool DeletePelriroBeleg(Mandant man, Erfassungsart erfassungsart, int belId, int fibuHandle, int wareneinsatz, int warenbestand,
            int verrechneteAnzahlung, int verrechneteAnzahlungOhneLeistung, int varOhneLeistungFremdwaehrung, bool silent)
        {
            foreach (var handle in new[] { fibuHandle, wareneinsatz, warenbestand, verrechneteAnzahlung, verrechneteAnzahlungOhneLeistung, varOhneLeistungFremdwaehrung })
            {
                if (handle == 0) continue;
                foreach (var table in new[] { "KHKOPNebensatz", "KHKOPHauptsatz" })
                    using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
                    {
                        cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                        cmd.CommandText = "DELETE FROM " + table + " WHERE Mandant = @m AND " + (table == "KHKOPHauptsatz" ? "TAN" : "Tan") + " = @h";
                        Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", man.Id);
                        Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "h", handle);
                        cmd.ExecuteNonQuery();
                    }
            }
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "UPDATE " + (erfassungsart == Erfassungsart.Verkauf ? "ELBELORVKBelege" : "ELBELOREKBelege") + " SET FibuHandle = 0 WHERE Mandant = @m AND BelID = @b";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "b", belId);
                cmd.ExecuteNonQuery();
            }
            return true;
        }
    }
}
