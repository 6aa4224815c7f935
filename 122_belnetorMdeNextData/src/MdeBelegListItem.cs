/*
 * Holds one document row for a list display: ids, five free text fields, reference ids, position
 * count and status. The two colour properties never return a blank value.
 */
namespace belnetor.Mde.Next.Data
{
    public class MdeBelegListItem
    {

        private string _farbeIdHex;
        private string _farbeIdHexSecond;

        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public int SessionID { get; set; }
        public long MdeBelID { get; set; }
        public string Feld1 { get; set; }
        public string Feld2 { get; set; }
        public string Feld3 { get; set; }
        public string Feld4 { get; set; }
        public string Feld5 { get; set; }
        public int ReferenzBelID { get; set; }
        public int ReferenzVorID { get; set; }
        public int AnzahlPositionen { get; set; }
        public string InBearbeitung { get; set; }
        public BelegStatus BelegStatus { get; set; }
        public string Meldung { get; set; }
        /// <summary>
        /// If the stored value is null, empty or whitespace, the getter returns "Transparent", so a
        /// colour binding always gets a usable string. The setter stores the raw value unchanged.
        /// </summary>
        public string FarbeIdHex { get => string.IsNullOrWhiteSpace(_farbeIdHex) ? "Transparent" : _farbeIdHex; set => _farbeIdHex = value; }
        public string FarbeIdHexSecond { get => string.IsNullOrWhiteSpace(_farbeIdHexSecond) ? "Transparent" : _farbeIdHexSecond; set => _farbeIdHexSecond = value; }
    }
}
