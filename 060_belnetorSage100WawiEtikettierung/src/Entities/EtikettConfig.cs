/*
 * Holds the settings for one label print job (report, printer, batch and preview flags, count,
 * price factors), and Clone returns a member-wise copy of them.
 */
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class EtikettConfig
    {
        private int _anzahl;
        public int Id { get; set; }
        public string Report { get; set; }
        public string Printer { get; set; }
        public bool StapelDruck { get; set; }
        public bool Preview { get; set; }

        public int Anzahl 
        {
            get 
            { 
                // The getter runs the stored count through ConversionHelper.ToInt32 and stores the
                // result back before returning it.
                _anzahl = ConversionHelper.ToInt32(_anzahl);
                return _anzahl;
            }
            set { _anzahl = value; }
        }

        public decimal Faktor { get; set; }

        public decimal FaktorEK { get; set; }

        public decimal FaktorVK { get; set; }

        public decimal FaktorPPS { get; set; }

        public int Standardanzahl { get; set; }

        public EtikettConfig Clone()
        {
            // Every member is a value type or string, so setting a property on the copy leaves the
            // original unchanged.
            return (EtikettConfig)this.MemberwiseClone();
        }
    }
}
