/*
 * Describes a unit of measure with a weight flag and a conversion factor that defaults to one.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;

using Newtonsoft.Json;


namespace belnetor.Mde.Next.Data
{
    public class MengeneinheitenItem
    {
        public string ME { get; set; }
        public bool IstGewichtseinheit { get; set; }
        private decimal _umrechnungsfactor = decimal.One;
        public decimal Umrechungsfaktor
        {
            get
            {
                // A stored zero, even one set explicitly, is replaced by one on the next read.
                if (this._umrechnungsfactor == decimal.Zero) this._umrechnungsfactor = decimal.One;
                return this._umrechnungsfactor;
            }
            set => this._umrechnungsfactor = value;
        }
    }
}
