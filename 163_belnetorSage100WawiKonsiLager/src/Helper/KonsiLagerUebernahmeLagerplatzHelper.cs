// Own helper of the Konsilager module (used by 070, absent from the first commit): presets the Konsi storage place
// of the document's address (abaKonsiLagerAdresse) on the positions of a document resp. on one position.
using System.Linq;
using belnetor.Sage100.Wawi.KonsiLager.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.KonsiLager.Helper
{
    public class KonsiLagerUebernahmeLagerplatzHelper
    {
        private readonly Mandant _man;
        private readonly Beleg _beleg;
        private readonly BelegPosition _position;
        private int _platzId;

        public KonsiLagerUebernahmeLagerplatzHelper(Mandant man, Beleg beleg)
        {
            _man = man;
            _beleg = beleg;
        }

        public KonsiLagerUebernahmeLagerplatzHelper(Mandant man, BelegPosition position) : this(man, position?.Parent)
        {
            _position = position;
        }

        /// <summary>True when the document's address has a Konsi storage place.</summary>
        public bool Validate()
        {
            _platzId = KonsiLagerAdresseData.Get(_man, _beleg)?.KonsiLagerplatzId ?? 0;
            return _platzId != 0;
        }

        public void ExecuteBelegTransform()
        {
            foreach (var pos in _beleg.Positionen.Where(p => p.HatLagerfuehrung))
                SetPlatz(pos);
        }

        public void ExecutePositionSetArtikel() => SetPlatz(_position);

        private void SetPlatz(BelegPosition pos) => pos.SetLagerplatz(_platzId, KonsiLagerData.GetLagerplatzKurzbezeichnung(_man, _platzId));
    }
}
