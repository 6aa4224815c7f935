/*
 * Row type for ELBELORPpsFaBelege, keyed by BelID and Mandant. Its BelID matches the BelID columns
 * of PpsFaBelegePositionenItem and PpsFaBelegeAGPositionenItem. Besides nullable text, quantity
 * and date columns, it holds eight short flag columns, each paired with a bool wrapper that treats
 * only -1 as true and writes -1 or 0. The Angelegt, Geaendert and Archiviert pairs at the end are
 * plain nullable values that nothing here sets.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [ELBELORPpsFaBelege]
/// </summary>
[SqlTableInstruction(tableName: "ELBELORPpsFaBelege")]
public class PpsFaBelegeItem
{
    #region Properties

    
    [Key]
    public int BelID { get; set; }
    
    [Key]
    public short Mandant { get; set; }
    
    /// <summary>
    /// Non-nullable, so it reads 0 until assigned, unlike Belegjahr and Belegnummer below.
    /// </summary>
    public int StrukturID { get; set; }
    
    /// <summary>
    /// Belegjahr and Belegnummer are both nullable, so a new instance has null in each.
    /// </summary>
    public short? Belegjahr { get; set; }
    
    public int? Belegnummer { get; set; }
    
    public string? Artikelnummer { get; set; }
    
    public string? Variante { get; set; }
    
    public string? Bezeichnung1 { get; set; }
    
    public string? Bezeichnung2 { get; set; }
    
    public string? Matchcode { get; set; }
    
    public string? Memo { get; set; }
    
    public string? Zeichnungsnummer { get; set; }
    
    public short? Terminierung { get; set; }
    
    /// <summary>
    /// Sollmenge, Fertigungmenge, Bestellmenge and Istmenge are separate nullable decimals, and
    /// nothing here derives one from another.
    /// </summary>
    public decimal? Sollmenge { get; set; }
    
    public decimal? Fertigungmenge { get; set; }
    
    public decimal? Bestellmenge { get; set; }

    public decimal? Istmenge { get; set; }
    
    public DateTime? Sollstarttermin { get; set; }
    
    public DateTime? Iststarttermin { get; set; }
    
    public DateTime? Sollendtermin { get; set; }
    
    public DateTime? Istendtermin { get; set; }
    
    public short? VerursacherTyp { get; set; }
    
    public short IstEingelastet { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstEingelastetBool 
    {
        // Only -1 reads as true, so a stored 1 or any other nonzero value reads as false.
        get => IstEingelastet == -1;
        set
        {
            if (value)
                IstEingelastet = -1;
            else
                IstEingelastet = 0;
        }
    }
    
    public short IstBegonnen { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstBegonnenBool 
    {
        // The flags are independent columns, and nothing here keeps them consistent; for example,
        // IstBeendet = -1 with IstBegonnen = 0 is accepted.
        get => IstBegonnen == -1;
        set
        {
            if (value)
                IstBegonnen = -1;
            else
                IstBegonnen = 0;
        }
    }
    
    public short IstBeendet { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstBeendetBool 
    {
        get => IstBeendet == -1;
        set
        {
            if (value)
                IstBeendet = -1;
            else
                IstBeendet = 0;
        }
    }
    
    public short? AenderungsIndex { get; set; }
    
    public short IstGedruckt { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstGedrucktBool 
    {
        get => IstGedruckt == -1;
        set
        {
            if (value)
                IstGedruckt = -1;
            else
                IstGedruckt = 0;
        }
    }
    
    public string? AusfuehrungsArt { get; set; }
    
    public DateTime? IstEinlastungTermin { get; set; }
    
    public DateTime? IstBestelltTermin { get; set; }
    
    public DateTime? IstGeliefertTermin { get; set; }
    
    /// <summary>
    /// Nullable here, while PpsArbeitsgaengeItem declares its AuspraegungId as a non-nullable int
    /// with different casing.
    /// </summary>
    public int? AuspraegungID { get; set; }
    
    public int? PlatzID { get; set; }
    
    public string? DimText { get; set; }
    
    public string? Zusatztext { get; set; }
    
    public string? Fertigungsart { get; set; }
    
    public string? Projekt { get; set; }
    
    public string? Kostentraeger { get; set; }
    
    public string? Kostenstelle { get; set; }
    
    public short IstGesperrt { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstGesperrtBool 
    {
        get => IstGesperrt == -1;
        set
        {
            if (value)
                IstGesperrt = -1;
            else
                IstGesperrt = 0;
        }
    }
    
    /// <summary>
    /// A nullable short with no bool wrapper, so it is not mapped to true or false here and may
    /// hold null.
    /// </summary>
    public short? KapBelegungPruefen { get; set; }
    
    public short IstCadFreigegeben { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstCadFreigegebenBool 
    {
        get => IstCadFreigegeben == -1;
        set
        {
            if (value)
                IstCadFreigegeben = -1;
            else
                IstCadFreigegeben = 0;
        }
    }
    
    /// <summary>
    /// PKonfigID is a string while PKonfigPosID below is an int?, and the two are set
    /// independently.
    /// </summary>
    public string? PKonfigID { get; set; }
    
    public short IstReaktiviert { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstReaktiviertBool 
    {
        get => IstReaktiviert == -1;
        set
        {
            if (value)
                IstReaktiviert = -1;
            else
                IstReaktiviert = 0;
        }
    }
    
    public int? PKonfigPosID { get; set; }
    
    public string? Sprache { get; set; }
    
    public short Aktiv { get; set; }
    
    [SqlIgnoreProperty]
    public bool AktivBool 
    {
        // Setting false always writes 0, replacing whatever was stored before.
        get => Aktiv == -1;
        set
        {
            if (value)
                Aktiv = -1;
            else
                Aktiv = 0;
        }
    }
    
    public string? AngelegtVon { get; set; }
    
    public DateTime? AngelegtAm { get; set; }
    
    public string? GeaendertVon { get; set; }
    
    public DateTime? GeaendertAm { get; set; }
    
    public string? ArchiviertVon { get; set; }
    
    public DateTime? ArchiviertAm { get; set; }
    

    #endregion


    #region implementisations

    public PpsFaBelegeItem Clone()
    {
        // Shallow copy. All properties are value types or strings, so the clone can be edited
        // without touching the original.
        return (PpsFaBelegeItem) MemberwiseClone();
    }

    #endregion
}
