// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.Lagerbewegungsart: a stock movement type of
// the company (ELBELORLagerbewegungsarten); Bestandswirkung -1 is an issue, 1 a receipt, 0 a transfer between bins.
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class Lagerbewegungsart
    {
        private readonly Mandant _man;
        private string _bewegungsart;

        /// <summary>A movement type given by its code only (no lookup).</summary>
        public Lagerbewegungsart() { }

        public Lagerbewegungsart(Mandant man, DateTime applikationsDatum)
        {
            _man = man;
        }

        /// <summary>Setting the code reads the movement type's row; an unknown code leaves Wirkung 0 and Bezeichnung empty.</summary>
        public string Bewegungsart
        {
            get => _bewegungsart;
            set
            {
                _bewegungsart = value;
                if (_man == null) return;
                var where = "Mandant = " + _man.Id + " AND Bewegungsart = '" + (value ?? string.Empty).Replace("'", "''") + "'";
                Wirkung = _man.MainDevice.Lookup.GetInt16("Bestandswirkung", "ELBELORLagerbewegungsarten", where);
                Bezeichnung = _man.MainDevice.Lookup.GetString("Bezeichnung", "ELBELORLagerbewegungsarten", where);
                Existiert = _man.MainDevice.Lookup.RowExists("Bewegungsart", "ELBELORLagerbewegungsarten", where);
                IstInventurbuchung = _man.MainDevice.Lookup.GetInt16("Inventurbuchung", "ELBELORLagerbewegungsarten", where) != 0;
            }
        }

        public string Bezeichnung { get; private set; }
        public short Wirkung { get; private set; }
        public bool Existiert { get; private set; }
        public bool IstInventurbuchung { get; private set; }
        public bool IstZugang => Wirkung > 0;
        public bool IstAbgang => Wirkung < 0;
        public bool IstUmbuchung => Existiert && Wirkung == 0;
    }
}
