// Stand-in for the Renlarex host: document functions (Renlarex.OfficeLine.Wawi.BelegBasic.BelegFunctions). Deleting the
// accounting (FiBu) side of a document removes its open items (the KHKOPHauptsatz/KHKOPNebensatz rows whose TAN is one of the FiBu handles)
// and the document's FiBu handle. A document is locked (BelegSperre) while another connection holds its write semaphore.
// AnsprechpartnerTyp reads the contact-assignment kind of a document type (column Ansprechpartnerzuordnung of
// KHKVKBelegarten/KHKEKBelegarten; none set = standard contact).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public static class BelegFunctions
    {
        /// <summary>The document's number as it shows it (Beleg.BelegnummerFormatiert): Belegnummer of the sales or purchase document.</summary>
        public static string FormatBelegNummer(Mandant man, Erfassungsart erfassungsart, int belId) =>
            man.MainDevice.Lookup.GetString("Belegnummer", erfassungsart == Erfassungsart.Einkauf ? "KHKEKBelege" : "KHKVKBelege", "Mandant = " + man.Id + " AND BelID = " + belId);

        /// <summary>True when another connection holds the document's write lock (semaphore "Beleg (VK)"/"Beleg (EK)", key = BelID).</summary>
        public static bool BelegSperre(Mandant man, Erfassungsart erfassungsart, int belId)
        {
            using (var sema = man.MultiUserServiceMain.AquireSemaphore(erfassungsart == Erfassungsart.Einkauf ? "Beleg (EK)" : "Beleg (VK)", belId.ToString(), Renlarex.Core.MultiUser.SemaphoreLockMode.Write))
                return sema.Failed;
        }

        /// <summary>The text as an HTML document (line breaks as br); a text that already is one stays as it is.</summary>
        public static string AddHtmlTagToString(string text)
        {
            if (string.IsNullOrEmpty(text) || text.TrimStart().StartsWith("<html", System.StringComparison.OrdinalIgnoreCase)) return text;
            return "<html><body>" + System.Net.WebUtility.HtmlEncode(text).Replace("\r\n", "\n").Replace("\n", "<br>") + "</body></html>";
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
                cmd.CommandText = "UPDATE " + (erfassungsart == Erfassungsart.Verkauf ? "ELBELORVKBelege" : "ELBELOREKBelege") + " SET FibuTan = 0 WHERE Mandant = @m AND BelID = @b";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "b", belId);
                cmd.ExecuteNonQuery();
            }
            return true;
        }

        public static Ansprechpartnerzuordnung AnsprechpartnerTyp(Mandant man, Erfassungsart erfassungsart, string kennzeichen)
        {
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.Transaction = man.MainDevice.ConnectionAdoNet.RealTransaction;
                cmd.CommandText = "SELECT Ansprechpartnerzuordnung FROM " + (erfassungsart == Erfassungsart.Verkauf ? "KHKVKBelegarten" : "KHKEKBelegarten") + " WHERE Kennzeichen = @k";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "k", kennzeichen);
                var value = cmd.ExecuteScalar();
                return value == null || value is System.DBNull ? Ansprechpartnerzuordnung.Standardansprechpartner : (Ansprechpartnerzuordnung)System.Convert.ToInt32(value);
            }
        }
    }
}
