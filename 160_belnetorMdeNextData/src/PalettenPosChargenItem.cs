/*
 * Maps one batch (Charge) row of a pallet position, keyed by Mandant, Versandeinheit, Belegjahr,
 * StID and Charge, with its quantity, display order and running numbers. PalettenPosItem builds
 * and clones these in SetMenge and Clone.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

[SqlTableInstruction("abaPalettenPosChargen")]
public class PalettenPosChargenItem
{
    [SqlIgnoreProperty]
    public DateTime? Verfallsdatum { get; set; }
    
    [SqlIgnoreProperty]
    public DateTime? ErstelltDatum { get; set; }

    #region Table Fields

    [Key]
    public short Mandant { get; set; }

    [Key]
    public long Versandeinheit { get; set; }

    [Key]
    public short Belegjahr { get; set; }

    [Key]
    public int StID { get; set; }

    /// <summary>
    /// Defaults to an empty string, so ToLower calls on it in PalettenPosItem do not hit a null on
    /// new items.
    /// </summary>
    [Key]
    public string Charge { get; set; } = "";

    public decimal? Menge { get; set; }

    public Guid GUID { get; set; }

    public int? AnzeigeIndex { get; set; }

    public int? LfdNummerInCharge { get; set; }

    public int? LfdNummerInArtikelCharge { get; set; }
    #endregion

    public PalettenPosChargenItem Clone()
    {
        // All fields are values or strings, so edits to the copy made in PalettenPosItem.SetMenge
        // leave the original untouched.
        return (PalettenPosChargenItem)this.MemberwiseClone();
    }
}
