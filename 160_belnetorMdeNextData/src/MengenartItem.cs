/*
 * Holds one quantity kind of an article with its conversion factor, decimal places and unit; a
 * stored factor of 0 reads back as 1, so multiplying by Umrechnung never yields zero.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    public class MengenartItem
    {

        public ArtikelMengenart Mengeart { get; set; }

        private decimal _umr;
        public decimal Umrechnung { get { if (_umr == 0) return 1; else return _umr; } set { _umr = value; } }

        public short Nks { get; set; }

        public string Me { get; set; }
    }
}
