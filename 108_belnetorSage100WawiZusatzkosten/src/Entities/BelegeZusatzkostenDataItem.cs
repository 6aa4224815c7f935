/*
 * Mutable record of one additional-cost line on a document, with no behaviour of its own. It holds
 * identity values, the cost type with its pricing, allocation and posting settings,
 * manual-override flags, and provision and reference links. The nullable members let a caller tell
 * a missing value apart from zero. Nothing here validates, defaults or cross-checks the fields, so
 * those rules belong to whoever fills the object.
 */
namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class BelegeZusatzkostenDataItem
{
    public int AenderungsNr { get; set; }

    public short Mandant { get; set; }

    public int BelID { get; set; }     // Beleg ID/Handle

    public int ID { get; set; }  // Eindeutiger Key Primary Key

    public short Wirkung { get; set; }

    public string Kostenart { get; set; }

    public string Bezeichnung { get; set; }

    /// <summary>
    /// Null here means no total was supplied. The class neither falls back to zero nor computes the
    /// total from Betrag or Prozentsatz.
    /// </summary>
    public decimal? GesamtBetragEW { get; set; }

    public decimal? UmlageBasis { get; set; }

    public string UmlageBasisME { get; set; }

    public short? Umlageverfahren { get; set; }

    public short Preisfindung { get; set; }

    public decimal? Betrag { get; set; }

    public decimal? Prozentsatz { get; set; }

    public string Kreditor { get; set; }

    public string Sachkonto { get; set; }

    public string Gegenkonto { get; set; }

    public int? ZusatzkostenBereichID { get; set; }

    public int? ZusatzkostenKontoID { get; set; }

    public int? ZusatzkostenKontoArtikelID { get; set; }

    public bool IstManuell { get; set; }

    public bool IstEinzelpreisManuell { get; set; }

    public bool IstGesamtBetragManuell { get; set; }

    public bool MitRueckstellung { get; set; }

    public int? RueckstellungID { get; set; }
       
    public int? FibuTan { get; set; }

    public short? Prioritaet { get; set; }

    public decimal? MindestgewichtVE { get; set; }

    public short? Preiseinheit { get; set; }

    public bool MitRahmenvertrag { get; set; }

    public int? ReferenzBelPosID { get; set; }

    public int? ReferenzBelID { get; set; }

    public string ReferenzBelegnummer { get; set; }

    public string ReferenzText { get; set; }

    public string ReferenzTyp { get; set; }

    public short ReferenzWirkung { get; set; }

    public short? Zuordnungsart { get; set; }

    public string Rechnungskostenart { get; set; }

}
