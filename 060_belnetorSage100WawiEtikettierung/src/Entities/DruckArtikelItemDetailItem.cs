/*
 * Holds the document and address details behind one article print entry. The constructor that
 * takes a connection loads the user-defined fields for the class name returned below, using the
 * given connection and transaction. The parameterless constructor skips that load.
 */
using belnetor.Shared.Data;
using System;
using System.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
  /// <summary>
  /// Stores all print information for one particular article
  /// </summary>
  public class DruckArtikelItemDetailItem : UserDefinedFieldEntityBase
  {
    private DateTime _belegdatum;

    public override string UserDefinedFieldsClassName => "abaEtikettendruckDetail";
    public int ID { get; internal set; }
    public int DruckJobId { get; internal set; }
    public int ConnID { get; internal set; }
    public short Mandant { get; set; }
    public short? Erfassungsart { get; set; }
    public int? BelID { get; set; }
    public int? BelPosID { get; set; }
    public int? BelPosStID { get; set; }
    public int? ReferenzBelPosStID { get; set; }
    public string Belegart { get; set; }
    public int? Belegjahr { get; set; }
    public int? Belegnummer { get; set; }
    public string BelegnummerFormatiert { get; set; }
    /// <summary>
    /// Reading clamps the value. Any stored date earlier than the floor date parsed from the
    /// literal is replaced, written back into the field and returned. So an unset value
    /// (DateTime.MinValue) reads as the floor date, and the field keeps the floor date from then
    /// on.
    /// </summary>
    public DateTime Belegdatum { get => _belegdatum < Convert.ToDateTime("01.01.1900") ? _belegdatum = Convert.ToDateTime("01.01.1900") : _belegdatum; set => _belegdatum = value; }
    public int? Periode { get; set; }
    public string A0Empfaenger { get; set; }
    public string A0Matchcode { get; set; }
    public int A0Adresse { get; set; }
    public int A1Adresse { get; set; }
    public string Referenznummer { get; set; }
    public string Referenzzeichen { get; set; }
    public string Lieferschein { get; set; }
    public decimal Menge { get; set; }
    public string Mengeneinheit { get; set; }
    public int Mengenart { get; set; }
    public string Position { get; set; }

    public DruckArtikelItemDetailItem()
    {
    }

    /// <summary>
    /// Passing conn and trans to the provider runs the field lookup on the caller's connection and
    /// inside its open transaction.
    /// </summary>
    public DruckArtikelItemDetailItem(IDbConnection conn, IDbTransaction trans)
    {
      UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, trans, UserDefinedFieldsClassName);
    }

    /// <summary>
    /// Shallow copy: the clone shares any reference-typed members with the original, including
    /// UserDefinedFields as set by the base class or the loading constructor.
    /// </summary>
    public DruckArtikelItemDetailItem Clone()
    {
      return (DruckArtikelItemDetailItem)MemberwiseClone();
    }
  }
}
