// Stand-in for the Renlarex host: the checks of the document entry (Renlarex.OfficeLine.Wawi.ValidationEngine.Belegerfassung):
// what the client may do with a loaded document, and whether a target type may be used for picking.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.OfficeLine.Wawi.ValidationEngine
{
    public class Belegerfassung
    {
        public Belegerfassung() { }
        public Belegerfassung(bool silent, ValidationRule rule) { }
        public Belegerfassung(ValidationRule rule) { }

        /// <summary>A position may be inserted after it while its document is not handed to accounting.</summary>
        public bool CanInsertPosition(BelegPosition position) => position?.Parent == null || position.Parent.FibuHandle == 0;

        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();
        public bool HatValidierungsfehler { get; set; }
        public bool IsEditable { get; private set; }
        public bool IstParkenMoeglich { get; private set; }
        public bool IstInfodruckMoeglich { get; private set; }
        public bool IstBelegUebernehmeMoeglich { get; private set; }
        public bool IstBelegLoeschenMoeglich { get; private set; }
        public bool IstBelegRabatteBearbeitenMoeglich { get; private set; }

        /// <summary>A document handed to accounting (FiBu handle) can no longer be edited or deleted.</summary>
        public bool BelegAfterLoad(Mandant man, Beleg beleg, ref ApplicationContext context)
        {
            IsEditable = beleg.FibuHandle == 0;
            IstParkenMoeglich = IsEditable;
            IstInfodruckMoeglich = true;
            IstBelegUebernehmeMoeglich = true;
            IstBelegLoeschenMoeglich = IsEditable;
            IstBelegRabatteBearbeitenMoeglich = IsEditable;
            return true;
        }

        public bool IstAZVVerfuegbar(Mandant man, Beleg beleg) => false;
        public bool IstZessionVerfuegbar(Mandant man, Beleg beleg) => false;

        /// <summary>The target type must exist.</summary>
        public bool VorgangCheckZielbelegartFuerKommissionierung(Mandant man, Beleg beleg, string zielKennzeichen)
        {
            if (new Belegarten(man).Belegart(man, beleg.Erfassungsart, zielKennzeichen) != null) return true;
            Errors.AppendError(25020, "Unbekannte Belegart '" + zielKennzeichen + "'.");
            return false;
        }
    }
}
