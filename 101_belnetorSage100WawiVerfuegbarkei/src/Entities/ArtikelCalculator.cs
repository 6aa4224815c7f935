/*
 * Converts article quantities between a unit and the base unit with one fixed conversion factor
 * and number of decimal places. Both methods pass through ArtikelMengen.Transform and differ only
 * in its boolean flag.
 */
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class ArtikelCalculator
    {
        readonly decimal _faktor;
        readonly short _nks;

        public ArtikelCalculator()
        { }

        public ArtikelCalculator(decimal umrechnungsFactor, short nks)
            : this()
        {
            _faktor = umrechnungsFactor;
            // A zero factor is replaced by one, so Transform never receives zero from this
            // constructor.
            if (_faktor == decimal.Zero)
                _faktor = decimal.One;

            _nks = nks;
        }

        public decimal CalculateMenge(decimal mengeBasis)
        {
            return ArtikelMengen.Transform(mengeBasis, _faktor, false, _nks, 0);
        }

        public decimal CalculateMengeBasis(decimal menge)
        {
            return ArtikelMengen.Transform(menge, _faktor, true, _nks, 0);
        }
    }
}
