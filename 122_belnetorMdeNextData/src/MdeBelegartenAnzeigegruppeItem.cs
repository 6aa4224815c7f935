/*
 * Maps one row of abaMdeBelegartenAnzeigeGruppen, keyed by ID together with Mandant; the
 * Belegarten list carries SqlIgnoreProperty and starts empty.
 */
using belnetor.Extensions.Data;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegartenAnzeigeGruppen")]
    public class MdeBelegartenAnzeigegruppeItem
    {
        [Key]
        public int ID { get; set; }

        [Key]
        public short Mandant { get; set; }

        /// <summary>
        /// Starts as an empty string rather than null.
        /// </summary>
        public string Matchcode { get; set; } = "";

        public string FarbeIdHex { get; set; }

        public short? SymbolTyp { get; set; }

        public short? AnzeigeIndex { get; set; }

        public int? Aktiv { get; set; }

        /// <summary>
        /// The shallow copy shares this instance's Belegarten list.
        /// </summary>
        public MdeBelegartenAnzeigegruppeItem Clone()
        {
            return (MdeBelegartenAnzeigegruppeItem)MemberwiseClone(); 
        }

        [SqlIgnoreProperty]
        public List<MdeBelegartenItem> Belegarten { get; set; } = new List<MdeBelegartenItem>();
    }
}
