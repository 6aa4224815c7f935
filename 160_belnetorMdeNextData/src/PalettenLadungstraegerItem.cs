/*
 * Maps one load carrier row of the abaPalettenLadungstraeger table, with the key made up of
 * Mandant, Versandeinheit, BelegJahr, Typ and Ladungstraeger, together with its dimensions, weight
 * and counting factors. ToLadungstragerItem turns it into a LadungstraegerItem, and Clone gives an
 * independent copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

[SqlTableInstruction("abaPalettenLadungstraeger")]
public class PalettenLadungstraegerItem
{
    /// <summary>
    /// Copies only the ten fields shared with LadungstraegerItem. Versandeinheit, BelegJahr,
    /// GewichtsFaktor, Artikelnummer, GUID, WandHoehe, Anzahl, AnzahlFaktor and Berechnungsart are
    /// left out.
    /// </summary>
    public LadungstraegerItem ToLadungstragerItem()
    {
        return new LadungstraegerItem
        {
            Bezeichnung = Bezeichnung,
            Breite = Breite,
            Gewicht = Gewicht,
            Hoehe = Hoehe,
            Lademeter = Lademeter,
            Ladungstraeger = Ladungstraeger,
            Laenge = Laenge,
            Mandant = Mandant,
            Matchcode = Matchcode,
            Typ = Typ,
        };
    }

    #region Table Fields

    [Key]
    public short Mandant { get; set; }

    [Key]
    public long Versandeinheit { get; set; }

    [Key]
    public short BelegJahr { get; set; }

    public string Bezeichnung { get; set; }

    public string Matchcode { get; set; }

    public decimal? Laenge { get; set; }

    public decimal? Breite { get; set; }

    public decimal? Hoehe { get; set; }

    public decimal? Gewicht { get; set; }

    public decimal? Lademeter { get; set; }

    public decimal? GewichtsFaktor { get; set; }

    public string Artikelnummer { get; set; }

    public Guid GUID { get; set; }

    public decimal? WandHoehe { get; set; }

    [Key]
    public short Typ { get; set; }

    [Key]
    public string Ladungstraeger { get; set; } = "";

    public int? Anzahl { get; set; }

    public int? AnzahlFaktor { get; set; }

    public short Berechnungsart { get; set; }
    #endregion

    public PalettenLadungstraegerItem Clone()
    {
        // A shallow copy is enough here because every property is a value type, a nullable value
        // or an immutable string, so the copy shares no mutable state.
        return (PalettenLadungstraegerItem)this.MemberwiseClone();
    }
}
