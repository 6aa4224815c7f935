/*
 * Holds one stock quantity at a location with optional batch and expiry and a validity start, and
 * can copy itself or build a text key from location, validity start and batch.
 */
using System;

namespace belnetor.Disposition
{
    public class BestandItem
    {
        public string Charge { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public decimal Menge { get; set; }
        public DateTime ValidFrom { get; set; }
        public string Standort { get; set; }

        public BestandItem Clone()
        {
            return (BestandItem)MemberwiseClone();
        }

        public string CollectionKey()
        {
            // A null or empty Charge drops the third key segment.
            if (string.IsNullOrEmpty(Charge))
                return string.Format("{0}:{1}", Standort.Trim(), ValidFrom);
            else
                return string.Format("{0}:{1}:{2}", Standort.Trim(), ValidFrom, Charge);
        }
    }
}
