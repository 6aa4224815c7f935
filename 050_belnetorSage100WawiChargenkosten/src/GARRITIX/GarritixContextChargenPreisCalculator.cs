/*
 * Carries the state that a GARRITIX price calculation for one document line works on. Mandant and
 * Pos are fixed at construction and read-only. EinzelPreisEw starts with the value passed in and
 * is the only state that can be changed afterwards.
 */
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Chargenkosten.GARRITIX
{
    /// <summary>
    /// GARRITIX context for calculating the batch price of one document line.
    /// </summary>
    public class GarritixContextChargenPreisCalculator : GarritixContextEngine
    {
        private readonly Mandant _man;
        private readonly Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition _pos;
        private decimal _einzelPreisEw;

        /// <summary>
        /// The arguments are stored without null checks.
        /// </summary>
        public GarritixContextChargenPreisCalculator(Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition pos, decimal einzelPreisEw)
        {
            _man = man;
            _einzelPreisEw = einzelPreisEw;
            _pos = pos;
        }

        public Mandant Mandant
        {
            get { return _man; }
        }

        public Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition Pos
        {
            get { return _pos; }
        }

        public decimal EinzelPreisEw
        {
            get { return _einzelPreisEw; }
            // The setter lets whatever works on this context replace the starting price.
            set { _einzelPreisEw = value; }
        }
    }
}
