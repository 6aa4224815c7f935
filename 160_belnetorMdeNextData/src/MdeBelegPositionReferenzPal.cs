/*
 * Holds one pallet of a position reference together with its parcels and the pallet and
 * pallet-position items it was taken from. SetPalette and SetPalettePosition copy the identifying
 * numbers from those items into the stored columns. UpdateKeys on the owning reference assigns
 * MdeBelPosPalID by 1-based list position and pushes the keys into the parcels, filling a parcel
 * ID only where it is not yet positive.
 */
using belnetor.Data;
using System.Text.Json.Serialization;

namespace belnetor.MdeNext.Data;
[SqlTableInstruction("abaMdeBelegePositionenReferenzPal", "MDE-BelegpositionPalette")]
public class MdeBelegPositionReferenzPal: UserDefinedFieldEntityBase
{
    [SqlIgnoreProperty]
    public PalettenPosItem? PalettePosItem { get; set; }

    /// <summary>
    /// The private setter means only SetPalette changes this, which keeps it in step with
    /// Versandeinheit and Belegjahr.
    /// </summary>
    [SqlIgnoreProperty]
    public PalettenItem? PaletteItem { get; private set; }

    /// <summary>
    /// pal may be null, which clears the pallet fields, but palPos must not be, because its StID is
    /// read.
    /// </summary>
    public void SetPalettePosition(PalettenItem pal, PalettenPosItem palPos)
    {
        SetPalette(pal);
        StID = palPos.StID;
        PalettePosItem = palPos;
    }

    public void SetPalette(PalettenItem? pal)
    {
        if (pal != null)
        {
            Versandeinheit = pal.Versandeinheit;
            Belegjahr = pal.Belegjahr;
            PaletteItem = pal;
        }
        else
        {
            // Without a pallet, both identifying numbers fall back to 0 and the item reference is
            // dropped.
            Versandeinheit = 0;
            Belegjahr = 0;
            PaletteItem = null;
        }
    }

    public MdeBelegPositionReferenzPal Clone()
    {
        // MemberwiseClone shares PalettePosItem and PaletteItem with the original; only the
        // Collies list is rebuilt with cloned entries.
        var tmp = (MdeBelegPositionReferenzPal)this.MemberwiseClone();

        tmp.Collies = new();

        foreach (var colli in Collies)
        {
            tmp.Collies.Add(colli.Clone());
        }

        return tmp;
    }
    
    /// <summary>
    /// Same name as the second argument of the table attribute on this class.
    /// </summary>
    public override string UserDefinedFieldsClassName => "MDE-BelegpositionPalette";

    #region Keys

    /// <summary>
    ///  GwMdeBelegPositionenReferenzPalTableIDKey
    /// </summary>
    [Key]
    public short Mandant { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzPalTableIDKey
    /// </summary>
    [Key]
    public int SessionID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzPalTableIDKey
    /// </summary>
    [Key]
    public long MdeBelID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzPalTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzPalTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosPalID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzPalTableIDKey
    /// </summary>
    [Key]
    public int ReferenzBelPosID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzPalTableIDKey
    /// </summary>
    [Key]
    public int ReferenzBelPosStID { get; set; }
    #endregion

    #region Column Properties
    public long Versandeinheit { get; set; }
    public short Belegjahr { get; set; }
    public int StID { get; set; }
    public int ReferenzStID { get; set; }
    public decimal? Menge { get; set; }
    public decimal? MengeBasis { get; set; }
    public long? GescanntMitVersandeinheit { get; set; }
    public short? GescanntMitBelegJahr { get; set; }
    public decimal Bruttogewicht { get; set; }
    public decimal Nettogewicht { get; set; }
    public decimal Taragewicht { get; set; }
    public decimal Laenge { get; set; }
    public decimal Breite { get; set; }
    public decimal Hoehe { get; set; }
    public int AnzahlLagen { get; set; }
    public int AnzahlIEKartonProLage { get; set; }
    public string? BatchId { get; set; }
    #endregion

    #region Not Mapped
    [SqlIgnoreProperty]
    public List<MdeBelegPositionReferenzPalColli> Collies { get; set; } = new();

    [Key]
    public string MachineID { get; set; } = "";
    #endregion
}
