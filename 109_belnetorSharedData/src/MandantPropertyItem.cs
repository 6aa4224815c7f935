/*
 * Holds one client setting row as MandantPropertyData reads it. Wert carries the value as text,
 * and Cache decides whether MandantPropertyManager keeps the item in memory.
 */
namespace belnetor.Shared.Data
{
    /// <summary>
    /// Zusatzdaten zum Mandanten
    /// </summary>
    public class MandantPropertyItem
    {
        public int Eigenschaft { get; set; }
        public short Jahr { get; set; }
        public short Mandant { get; set; }
        public string Bezeichnung { get; set; }
        public string Wert { get; set; }
        public short? Typ { get; set; }
        public bool Cache { get; set; }
        public int? Attribs { get; set; }
        public string PartnerId { get; set; }
    }
}
