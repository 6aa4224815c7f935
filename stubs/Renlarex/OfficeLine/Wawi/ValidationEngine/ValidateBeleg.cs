// Stand-in for the Renlarex host: document validation (Renlarex.OfficeLine.Wawi.ValidationEngine.ValidateBeleg). Checks: the
// account of the document exists and is not blocked; a takeover needs a target type and an account.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.OfficeLine.Wawi.ValidationEngine
{
    public class ValidateBeleg
    {
        public ValidateBeleg() { }
        public ValidateBeleg(bool silent, ValidationRule rule) { }

        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();
        public bool HatValidierungsfehler { get; set; }
        public bool HatFehler => Errors.NumberOfErrors > 0;

        /// <summary>Runs the checks; true when it ran (the findings are in Errors / HatValidierungsfehler).</summary>
        public bool AfterSetKonto(Mandant man, Beleg beleg, bool isLegacyClient)
        {
            var where = "Mandant = " + man.Id + " AND Kto = '" + (beleg.A0Konto ?? string.Empty).Replace("'", "''") + "'";
            if (man.MainDevice.Lookup.RowCount("*", "ELBELORKontokorrent", where) == 0)
                Errors.AppendError(25020, "Konto '" + beleg.A0Konto + "' nicht vorhanden.");
            else if (man.MainDevice.Lookup.GetInt32("IstGesperrt", "ELBELORKontokorrent", where) != 0)
                Errors.AppendError(25020, "Konto '" + beleg.A0Konto + "' ist gesperrt.");
            HatValidierungsfehler = Errors.Count > 0;
            return true;
        }

        public bool CheckBeleguebernahme(Mandant man, Beleg quellbeleg, Beleg zielbeleg)
        {
            if (zielbeleg.Belegart == null) Errors.AppendError(25020, "Keine Zielbelegart.");
            if (string.IsNullOrEmpty(zielbeleg.A0Konto)) Errors.AppendError(25020, "Kein Konto.");
            HatValidierungsfehler = Errors.Count > 0;
            return true;
        }
    }
}
