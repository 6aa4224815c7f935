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
    }
}
