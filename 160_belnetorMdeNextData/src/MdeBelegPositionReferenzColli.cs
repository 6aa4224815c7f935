/*
 * Holds one parcel of a position reference; UpdateKeys on the owning reference numbers
 * ReferenzColliID by the parcel's 1-based position in its Collies list. GetMengeBasis turns the
 * parcel quantity into a base quantity through MengenCalculator.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;
[SqlTableInstruction("abaMdeBelegePositionenReferenzCollis")]
public class MdeBelegPositionReferenzColli
{
    /// <summary>
    /// Computes the base quantity from Menge, with null treated as 0, by passing the factor,
    /// mengeBasisNks and 0 to MengenCalculator.GetMengeBasis.
    /// </summary>
    public decimal GetMengeBasis(decimal umrechnungsFaktor, short mengeBasisNks)
    {
        if (umrechnungsFaktor == 0) //Divison by Zero Protection :)
            umrechnungsFaktor = 1;

        return MengenCalculator.GetMengeBasis(Menge ?? 0, umrechnungsFaktor, mengeBasisNks, 0);
    }

    #region Keys

    /// <summary>
    ///  GwMdeBelegPositionenReferenzCollisTableIDKey
    /// </summary>
    [Key]
    public short Mandant { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzCollisTableIDKey
    /// </summary>
    [Key]
    public int SessionID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzCollisTableIDKey
    /// </summary>
    [Key]
    public long MdeBelID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzCollisTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzCollisTableIDKey
    /// </summary>
    [Key]
    public int ReferenzBelPosID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzCollisTableIDKey
    /// </summary>
    [Key]
    public int ReferenzBelPosStID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzCollisTableIDKey
    /// </summary>
    [Key]
    public int ReferenzColliID { get; set; }
    #endregion

    #region Column Properties
    public string? Charge { get; set; }
    public string? Seriennummer { get; set; }
    /// <summary>
    /// Versandeinheit, Belegjahr and StID are nullable here, unlike the non-nullable properties of
    /// the same names on MdeBelegPositionReferenzPal.
    /// </summary>
    public long? Versandeinheit { get; set; }
    public short? Belegjahr { get; set; }
    public int? StID { get; set; }
    public string? GRAI { get; set; }
    public decimal? Menge { get; set; }
    #endregion
    #region Not Mapped

    [Key]
    public string MachineID { get; set; } = "";

    #endregion

    public MdeBelegPositionReferenzColli Clone()
    {
        // A memberwise copy is a full copy here, since every property is a value type or a string.
        return (MdeBelegPositionReferenzColli)this.MemberwiseClone();
    }
}
