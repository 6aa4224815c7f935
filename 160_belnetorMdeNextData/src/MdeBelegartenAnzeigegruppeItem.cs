/*
 * MdeBelegartenAnzeigegruppeItem is a record keyed by ID and Mandant, with display settings and a
 * list of MdeBelegartenItem; Clone copies it shallowly, so the Belegarten list stays shared with
 * the original.
 */
using System.Collections.Generic;

using belnetor.Data;
namespace belnetor.MdeNext.Data;

[SqlTableInstruction("abaMdeBelegartenAnzeigeGruppen")]
public class MdeBelegartenAnzeigegruppeItem
{
    [Key] public int ID { get; set; }
    [Key] public short Mandant { get; set; }
    public string Matchcode { get; set; } = "";
    public string FarbeIdHex { get; set; }
    public short? SymbolTyp { get; set; }
    public short? AnzeigeIndex { get; set; }
    public int? Aktiv { get; set; }

    [SqlIgnoreProperty] public List<MdeBelegartenItem> Belegarten { get; set; } = new();

    public MdeBelegartenAnzeigegruppeItem Clone()
    {
        return (MdeBelegartenAnzeigegruppeItem)MemberwiseClone();
    }

}
