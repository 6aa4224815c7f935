/*
 * Describes one favourite entry per user and Mandant, with a type, an optional sort index, a
 * colour and a value.
 */
using belnetor.Data;
using Dapper;

#pragma warning disable CS8618

namespace belnetor.MdeNext.Data;

[SqlTableInstruction(tableName: "abaMdeBelegartenUserFavoriten")]
public class BelegartenUserFavoritenItem
{
    [SqlIgnoreProperty]
    [Key] public int ID { get; set; }
    public short Mandant { get; set; }
    public string? Kennzeichen { get; set; }
    public string? UserName { get; set; }
    public FavoritTyp Typ { get; set; }
    public short? SortierIndex { get; set; }
    public string? FarbeIdHex { get; set; }
    public string? Matchcode { get; set; }
    public string? Wert { get; set; }
    
}
