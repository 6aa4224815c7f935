// Stand-in for the Renlarex host: production order tools, the shrinkage of a quantity
// (Renlarex.OfficeLine.Pps.Fertigungsauftrag.Tools).
using System;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public static class Tools
    {
        /// <summary>The quantity including shrinkage: percent ("P" or empty) adds schwund % of the quantity, any other
        /// kind adds schwund as a fixed quantity; rounded to the decimals.</summary>
        public static decimal SchwundCalculate(decimal schwund, string schwundart, decimal menge, short nachkommastellen)
        {
            if (schwund == 0) return menge;
            var result = string.IsNullOrEmpty(schwundart) || schwundart.StartsWith("P", StringComparison.OrdinalIgnoreCase)
                ? menge * (1 + schwund / 100m)
                : menge + schwund;
            return Mathematic.Round(result, nachkommastellen);
        }

        /// <summary>Carries a sales position's change to the production orders it caused (originator type 1, the position's
        /// BelPosID): FertigungsterminAuftraggeber sets their target end date to the position's delivery date.</summary>
        public static void FaUpdateFromVKBeleg(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg,
            Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition pos, FaUpdateartFromVKBeleg updateart, ref ApplicationStateInfo errors)
        {
            if (updateart != FaUpdateartFromVKBeleg.FertigungsterminAuftraggeber || pos.Handle == 0) return;
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE ELBELORPpsFaBelege SET Sollendtermin = @termin WHERE Mandant = @man AND BelID IN "
                + "(SELECT BelID FROM ELBELORPpsFaBelegeBedarfVerursacher WHERE Mandant = @man AND Verursachertyp = 1 AND VerursacherID = @pos)");
            cmd.AppendInParameter("termin", typeof(DateTime), pos.Liefertermin);
            cmd.AppendInParameter("man", typeof(short), man.Id);
            cmd.AppendInParameter("pos", typeof(int), pos.Handle);
            cmd.ExecuteNonQuery();
        }
            /// <summary>The top order of the structure <paramref name="belegHandle"/> belongs to: follows the orders whose position
        /// makes it (BelIDNachfolger) upwards; the order itself when none does.</summary>
        public static int VerursacherHandleGet(Renlarex.OfficeLine.Engine.Mandant man, int belegHandle, bool oberstes)
        {
            int handle = belegHandle;
            var seen = new System.Collections.Generic.HashSet<int>();
            while (seen.Add(handle))
            {
                var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT BelID FROM ELBELORPpsFaBelegePositionen WHERE Mandant = @man AND BelIDNachfolger = @id AND BelID <> @id");
                cmd.AppendInParameter("man", typeof(short), man.Id);
                cmd.AppendInParameter("id", typeof(int), handle);
                int parent = 0;
                using (var r = cmd.ExecuteReader())
                    if (r.Read()) parent = r.GetInt32("BelID");
                if (parent == 0 || !oberstes) return parent == 0 ? handle : parent;
                handle = parent;
            }
            return handle;
        }

        /// <summary>The quantity <paramref name="menge"/> of the article in its stock unit as base quantity
        /// (ELBELORArtikel.UmrechnungsfaktorLME); <paramref name="zuLagermenge"/> converts the other way.</summary>
        public static decimal TransformMenge(Renlarex.OfficeLine.Engine.Mandant man, string artikelnummer, decimal menge, bool zuLagermenge)
        {
            var cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT UmrechnungsfaktorLME FROM ELBELORArtikel WHERE Mandant = @man AND Artikelnummer = @art");
            cmd.AppendInParameter("man", typeof(short), man.Id);
            cmd.AppendInParameter("art", typeof(string), artikelnummer);
            decimal faktor = 1;
            using (var r = cmd.ExecuteReader())
                if (r.Read()) faktor = r.GetDecimal("UmrechnungsfaktorLME");
            return ArtikelMengen.Transform(menge, faktor, !zuLagermenge);
        }

        /// <summary>Adds the order and, recursively, its loaded sub-assembly orders to <paramref name="belege"/>.</summary>
        public static void BelegToBelegeCollection(Beleg beleg, BelegCollection belege)
        {
            if (beleg == null || belege.Contains(beleg)) return;
            belege.Add(beleg);
            foreach (var b in beleg.Belege) BelegToBelegeCollection(b, belege);
        }
}
}
