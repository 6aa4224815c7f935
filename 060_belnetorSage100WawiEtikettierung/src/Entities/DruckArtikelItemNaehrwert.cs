/*
 * Holds one nutritional value row for a print job. The per-hundred, per-portion, daily-requirement
 * and reference-portion percentage figures are nullable, so a missing figure stays null rather
 * than reading as zero. Font flags and SortierIndex are stored with each row.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
  /// <summary>
  /// Stores all nutrional values of a particular article
  /// </summary>
  public class DruckArtikelItemNaehrwert : UserDefinedFieldEntityBase
  {
    public override string UserDefinedFieldsClassName => null;
    public int ID { get; internal set; }
    public int DruckJobId { get; internal set; }
    public int ConnID { get; internal set; }
    public short Mandant { get; set; }
    public int NaehrwertId { get; set; }
    public int NaehrwertParentId { get; set; }
    public string Bezeichnung { get; set; }
    public bool IstFettSchrift { get; set; }
    public bool IstKursivSchrift { get; set; }
    public int Nks { get; set; }
    public int SortierIndex { get; set; }
    public decimal? WertProHundert { get; set; }
    public decimal? WertProPortion { get; set; }
    public string Mengeneinheit { get; set; }
    public decimal? Tagesbedarf { get; set; }
    public decimal? ReferenzmengePortionProzent { get; set; }
    public string WertOperator { get; set; }

    /// <summary>
    /// Shallow copy: all declared members are value types, nullables or strings, so only reference
    /// members inherited from the base class end up shared.
    /// </summary>
    public DruckArtikelItemNaehrwert Clone()
    {
      return (DruckArtikelItemNaehrwert)MemberwiseClone();
    }
  }
}
