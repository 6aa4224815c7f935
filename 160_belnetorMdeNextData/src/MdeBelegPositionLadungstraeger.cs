using belnetor.Data;
using System.Text.Json.Serialization;

namespace belnetor.MdeNext.Data;
/// <summary>
/// Row of a load carrier attached to a document position; the key spans tenant, session, document,
/// position, carrier code, type and MachineID.
/// </summary>
[SqlTableInstruction("abaMdeBelegePositionenLadungstraeger", "MDE-Belegposition-Ladungstraeger")]
public class MdeBelegPositionLadungstraeger: UserDefinedFieldEntityBase
{
    [SqlIgnoreProperty]
    [JsonIgnore]
    public MdeBelegPosition Parent { get; set; }

    [SqlIgnoreProperty]
    public object ReferenceObject { get; set; } = null;

    public MdeBelegPositionLadungstraeger Clone()
    {
        // Shallow copy: Parent and ReferenceObject are shared with the original; the copy gets its
        // own Parameters dictionary.
        var clone = (MdeBelegPositionLadungstraeger)this.MemberwiseClone();
        clone.Parameters = new Dictionary<string, object>(this.Parameters);
        return clone;
    }

    public override string UserDefinedFieldsClassName => "MDE-Belegposition-Ladungstraeger";

    /// <summary>
    /// Values of Typ; 0 are the carriers taken over from the article (abaArtikelLadungstraeger.Typ = 0).
    /// </summary>
    public static class LadungstraegerTypen
    {
        public const short Eingang = 0;
    }

    #region Keys

    /// <summary>
    ///  MdeBelegPositionenLadungstraegerTableIDKey
    /// </summary>
    [Key]
    public short Mandant { get; set; }

    /// <summary>
    ///  MdeBelegPositionenLadungstraegerTableIDKey
    /// </summary>
    [Key]
    public int SessionID { get; set; }

    /// <summary>
    ///  MdeBelegPositionenLadungstraegerTableIDKey
    /// </summary>
    [Key]
    public long MdeBelID { get; set; }

    /// <summary>
    ///  MdeBelegPositionenLadungstraegerTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosID { get; set; }

    /// <summary>
    ///  MdeBelegPositionenLadungstraegerTableIDKey
    /// </summary>
    [Key]
    public string Ladungstraeger { get; set; } = null!;

    /// <summary>
    ///  MdeBelegPositionenLadungstraegerTableIDKey
    /// </summary>
    [Key]
    public short Typ { get; set; }
    #endregion

    #region Column Properties
    public bool IstHauptLadungstraeger { get; set; }
    public int Anzahl { get; set; }
    public decimal? Gewicht { get; set; }
    #endregion
    #region Not Mapped
    [SqlIgnoreProperty]
    public Dictionary<string, object> Parameters { get; private set; } = new();

    /// <summary>
    /// MachineID is part of the key even though it sits in the not-mapped region, so it must be set
    /// before saving.
    /// </summary>
    [Key]
    public string MachineID { get; set; } = "";
    #endregion
}
