// PpsFfBuildGesamtFm (defined nowhere in the first commit; 039's PpsFfBuildGesamtFmPaletten derives from it): the receipt
// builder of external manufacturing. A delivering purchase document (entry type 4100, its code among the delivering
// codes of company properties 250202402/250202403) completes the production order of each article position
// (Tools.GetFaBeleg) with the delivered base quantity through 034's total completion (GesamtFm).
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Pps;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Pps.Fremdfertigung.Builders
{
    public class PpsFfBuildGesamtFm : PpsFfBuildBase
    {
        private readonly Dictionary<BelegPosition, GesamtFm> _gesamtFm = new Dictionary<BelegPosition, GesamtFm>();

        protected override void Preparing()
        {
            // The document code must equal, case-insensitively, one code of a configured list; an
            // empty or missing document code matches no list.
            bool InListe(string liste) => !string.IsNullOrWhiteSpace(Beleg.Kennzeichen)
                && new string((liste ?? string.Empty).Select(c => char.IsLetterOrDigit(c) ? c : ' ').ToArray())
                    .Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)
                    .Any(k => string.Equals(k, Beleg.Kennzeichen.Trim(), StringComparison.OrdinalIgnoreCase));
            if ((int)Beleg.Erfassungsart != 4100
                || !InListe(BelegKennzeichenLiefernd) && !InListe(BelegKennzeichenLieferndOhneMek)
                || !Validate() || !LicenseValid())
                return;

            InitPalettenManager();
            foreach (var belPos in Beleg.Positionen.Where(p => p.Positionstyp == (Renlarex.OfficeLine.Wawi.Tools.Positionstyp)1))
            {
                var faBeleg = Tools.GetFaBeleg(Mandant, belPos);
                if (faBeleg == null)
                    continue;
                var gesRm = new FaBelegManager().PrepareGesamtRueckmeldung(Mandant, faBeleg.BelegHandle, belPos.MengeBasis, false, false);
                _gesamtFm[belPos] = gesRm;
                ExtendGesamtRueckmeldungWithPaletten(gesRm, belPos);
            }

            if (Errors.NumberOfErrors > 0)
                Errors.CopyTo(Beleg.Errors);
        }

        protected override void Executing()
        {
            foreach (var gesRm in _gesamtFm.Values)
                gesRm.Execute();
        }

        /// <summary>The delivered positions' pallets (039).</summary>
        protected virtual void InitPalettenManager()
        {
        }

        protected virtual void ExtendGesamtRueckmeldungWithPaletten(GesamtFm gesRm, BelegPosition belPos)
        {
        }

        protected GesamtFm GetGesamtRueckmeldung(BelegPosition belPos) => _gesamtFm.TryGetValue(belPos, out var gesRm) ? gesRm : null;
    }
}
