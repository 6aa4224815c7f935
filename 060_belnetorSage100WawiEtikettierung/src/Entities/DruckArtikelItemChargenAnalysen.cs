/*
 * Holds one batch-analysis characteristic for a print job entry. Target, actual and the min and
 * max tolerance bounds are each kept in three forms (decimal, text and date), all nullable or
 * reference-typed, so a row fills only the form that applies and leaves the others null.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
  /// <summary>
  /// Stores the batch analysis values of a particular article
  /// </summary>
  public class DruckArtikelItemChargenAnalysen : UserDefinedFieldEntityBase
  {
    public override string UserDefinedFieldsClassName => null;
    /// <summary>
    /// ID, DruckJobId and ConnID can be assigned only from inside this assembly, so outside callers
    /// can read them but not change them.
    /// </summary>
    public int ID { get; internal set; }
    public int DruckJobId { get; internal set; }
    public int ConnID { get; internal set; }
    public short Mandant { get; set; }
    public int MerkmalID { get; set; }
    public string Bezeichnung { get; set; }
    public short Type { get; set; }
    public short Nks { get; set; }
    public decimal? SollwertNum { get; set; }
    public decimal? IstwertNum { get; set; }
    public decimal? ToleranzAbsolutMinNum { get; set; }
    public decimal? ToleranzAbsolutMaxNum { get; set; }
    public string SollwertText { get; set; }
    public string IstwertText { get; set; }
    public string ToleranzAbsolutMinText { get; set; }
    public string ToleranzAbsolutMaxText { get; set; }
    public DateTime? SollwertDate { get; set; }
    public DateTime? IstwertDate { get; set; }
    public DateTime? ToleranzAbsolutMinDate { get; set; }
    public DateTime? ToleranzAbsolutMaxDate { get; set; }

    /// <summary>
    /// Shallow copy: every declared member is a value type, nullable or string, so only
    /// reference-typed members inherited from the base class stay shared with the original.
    /// </summary>
    public DruckArtikelItemChargenAnalysen Clone()
    {
      return (DruckArtikelItemChargenAnalysen)MemberwiseClone();
    }
  }
}
