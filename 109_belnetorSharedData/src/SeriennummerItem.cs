/*
 * Holds one Seriennummer row with its user-defined fields and is built like ChargeItem: a
 * colon-joined CollectionKey of Artikelnummer, AuspraegungId and Seriennummer, and a Clone that
 * replaces the copy's UserDefinedFields with UserDefinedFields.Clone(). Unlike ChargeItem,
 * abaFreigabeStatus here is a plain stored property with no user-field logic.
 */
using System;

namespace belnetor.Shared.Data
{
    public class SeriennummerItem : UserDefinedFieldEntityBase
    {
        public static string GetCollectionKey(string artikelnummer, int auspraegungId, string seriennummer)
        {
            // Example: ("A1", 0, "S9") gives "A1:0:S9".
            return String.Format("{0}:{1}:{2}", artikelnummer, auspraegungId, seriennummer);
        }

        public override string UserDefinedFieldsClassName
        {
            get { return "Seriennummer"; }
        }

        [SqlIgnoreProperty]
        public string CollectionKey { get { return GetCollectionKey(Artikelnummer, AuspraegungId, Seriennummer); } }

        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Seriennummer { get; set; }

        public DateTime? Verfallsdatum { get; set; }
        public string Langtext { get; set; }
        public string Charge { get; set; }
        public FreigabeStatus abaFreigabeStatus { get; set; }

        public byte[] Timestamp { get; set; } // rowversion

        public SeriennummerItem Clone()
        {
            var item = (SeriennummerItem)MemberwiseClone();
            item.UserDefinedFields = UserDefinedFields.Clone();
            return item;
        }
    }
}
