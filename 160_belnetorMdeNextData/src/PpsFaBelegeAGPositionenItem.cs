/*
 * Row type for ELBELORPpsFaBelegeAGPositionen, keyed by BelAGPosID and Mandant. It carries BelID
 * and BelPosID as plain columns whose names match keys of PpsFaBelegeItem and
 * PpsFaBelegePositionenItem. Its many nullable quantity, date and cost columns stay null until
 * set. Four short flag columns each get a bool wrapper that maps -1 to true. Clone makes a shallow
 * copy that shares no mutable state, since all properties are value types or strings.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [ELBELORPpsFaBelegeAGPositionen]
/// </summary>
[SqlTableInstruction(tableName: "ELBELORPpsFaBelegeAGPositionen")]
public class PpsFaBelegeAGPositionenItem
{
    #region Properties

    
    /// <summary>
    /// Together with Mandant this forms the two-part key, so BelAGPosID alone does not pick a row.
    /// </summary>
    [Key]
    public int BelAGPosID { get; set; }
    
    [Key]
    public short Mandant { get; set; }
    
    /// <summary>
    /// Shares its name with the key of PpsFaBelegeItem but is not marked [Key] here, so it defaults
    /// to 0 on a new instance.
    /// </summary>
    public int BelID { get; set; }
    
    public int BelPosID { get; set; }
    
    public short? Position { get; set; }
    
    public int? BelIDNachfolger { get; set; }
    
    /// <summary>
    /// A non-nullable short, whereas RessourceTypAg in PpsFaBelegePositionenItem is a short?.
    /// </summary>
    public short RessourceTypAG { get; set; }
    
    public string? RessourceNummerAg { get; set; }
    
    public string? Matchcode { get; set; }
    
    public string? Dimensionstext { get; set; }
    
    public string? Kapgruppennummer { get; set; }
    
    public string? Kapgruppenname { get; set; }
    
    public decimal? Menge { get; set; }
    
    public int? MengeNKS { get; set; }
    
    public string? MengeBerechnung { get; set; }
    
    public string? MengeDimensionen { get; set; }
    
    public decimal? Umrechnungsfaktor { get; set; }
    
    public short IstEinmalmenge { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstEinmalmengeBool 
    {
        // Only -1 counts as true, so for example a stored 1 reads as false.
        get => IstEinmalmenge == -1;
        set
        {
            if (value)
                IstEinmalmenge = -1;
            else
                IstEinmalmenge = 0;
        }
    }
    
    public decimal? Leistungsgrad { get; set; }
    
    public decimal? Prozentanteil { get; set; }
    
    public string? Ueberlappungzeittext { get; set; }
    
    public decimal? Ueberlappungzeit { get; set; }
    
    public decimal? Ueberlappungmenge { get; set; }
    
    public decimal? Preis { get; set; }
    
    public string? Lagermengeneinheit { get; set; }
    
    public decimal? Sollmenge { get; set; }
    
    public decimal? Fertigungmenge { get; set; }
    
    public decimal? Istmenge { get; set; }
    
    public DateTime? Sollstarttermin { get; set; }
    
    public DateTime? Iststarttermin { get; set; }
    
    public DateTime? Sollendtermin { get; set; }
    
    public DateTime? Istendtermin { get; set; }
    
    public short? Status { get; set; }
    
    public short? AenderungsIndex { get; set; }
    
    public string? Aenderungskennzeichen { get; set; }
    
    public decimal? SollArbeitsplatzkostenRuesten { get; set; }
    
    public decimal? SollArbeitsplatzkostenBetrieb { get; set; }
    
    public decimal? SollLohnkostenRuesten { get; set; }
    
    public decimal? SollLohnkostenBetrieb { get; set; }
    
    public decimal? SollEinzelpreis { get; set; }
    
    public string? WKz { get; set; }
    
    public decimal? Bestellmenge { get; set; }
    
    public string? AusfuehrungsArt { get; set; }
    
    public DateTime? IstEinlastungTermin { get; set; }
    
    public DateTime? IstBestelltTermin { get; set; }
    
    public DateTime? IstGeliefertTermin { get; set; }
    
    public decimal? IstArbeitsplatzkostenRuesten { get; set; }
    
    public decimal? IstArbeitsplatzkostenBetrieb { get; set; }
    
    public decimal? IstLohnkostenRuesten { get; set; }
    
    public decimal? IstLohnkostenBetrieb { get; set; }
    
    public decimal? IstGesamtpreis { get; set; }
    
    public decimal? Lieferausgangsmenge { get; set; }
    
    public string? AusfuehrungsArtAG { get; set; }
    
    public int? BelPosIDRessourcenliste { get; set; }
    
    public string? Materialteileart { get; set; }
    
    public short IstCadFixPos { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstCadFixPosBool 
    {
        // Same -1/0 mapping as IstEinmalmengeBool, and any other stored value reads as false.
        get => IstCadFixPos == -1;
        set
        {
            if (value)
                IstCadFixPos = -1;
            else
                IstCadFixPos = 0;
        }
    }
    
    public string? PositionCAD { get; set; }
    
    public string? Schwundart { get; set; }
    
    public decimal? Schwund { get; set; }
    
    public string? Wartezeittext { get; set; }
    
    public decimal? Wartezeit { get; set; }
    
    public short IstManuell { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstManuellBool 
    {
        get => IstManuell == -1;
        set
        {
            if (value)
                IstManuell = -1;
            else
                IstManuell = 0;
        }
    }
    
    public short IstFixZuordnung { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstFixZuordnungBool 
    {
        // Writing false stores 0 instead of keeping the previous value, so a nonstandard value is
        // lost once the setter runs.
        get => IstFixZuordnung == -1;
        set
        {
            if (value)
                IstFixZuordnung = -1;
            else
                IstFixZuordnung = 0;
        }
    }
    
    /// <summary>
    /// Sollruestzeit and BelegungDauer are non-nullable decimals, so a new instance holds 0 for
    /// both, while the other time and quantity columns start as null.
    /// </summary>
    public decimal Sollruestzeit { get; set; }
    
    public decimal BelegungDauer { get; set; }
    

    #endregion


    #region implementisations

    public PpsFaBelegeAGPositionenItem Clone()
    {
        // Shallow copy. Every property is a value type or an immutable string, so changes to the
        // copy do not affect the original.
        return (PpsFaBelegeAGPositionenItem) MemberwiseClone();
    }

    #endregion
}
