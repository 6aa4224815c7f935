/*
 * Carries one resolved unit for display or conversion: its unit type, name, factor and decimal
 * places.
 */
using belnetor.Extensions.Data.FromSage;

namespace belnetor.Mde.Next.Data
{
    public class MengenartItem
    {
        public ArtikelMengenart Mengeart { get; set; }
        public decimal Umrechnung
        {
            // A factor that was never set or was set to zero reads back as 1, so conversions never
            // multiply by zero.
            get => _umr == decimal.Zero ? decimal.One : _umr;
            set
            {
                _umr = value;
            }
        }

        private decimal _umr = decimal.Zero;
        public short Nks { get; set; }
        public string Me { get; set; }
    }
}
