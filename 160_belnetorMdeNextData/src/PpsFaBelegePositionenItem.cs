/*
 * Row type for ELBELORPpsFaBelegePositionen, with a three-part key of BelPosID, BelID and Mandant.
 * Unlike PpsFaBelegeAGPositionenItem, it makes the BelID key of PpsFaBelegeItem part of its own
 * key. Most columns are nullable quantities, times, dates and costs that start as null, and a few
 * non-nullable ones start at 0. Four short flags (IstEinmalmenge, IstFixtermin, IstCadFixPos,
 * Aktiv) each have a bool wrapper that treats only -1 as true.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [ELBELORPpsFaBelegePositionen]
/// </summary>
[SqlTableInstruction(tableName: "ELBELORPpsFaBelegePositionen")]
public class PpsFaBelegePositionenItem
{
    #region Properties

    
    [Key]
    public int BelPosID { get; set; }
    
    [Key]
    public int BelID { get; set; }
    
    [Key]
    public short Mandant { get; set; }
    
    public short? Position { get; set; }
    
    public int? BelIDNachfolger { get; set; }
    
    /// <summary>
    /// A string here, while RessourceTypAg further down and RessourceTypAG in
    /// PpsFaBelegeAGPositionenItem are shorts.
    /// </summary>
    public string? RessourceTyp { get; set; }
    
    public string? RessourceNummer { get; set; }
    
    public string? ArbeitsgangNummer { get; set; }
    
    public string? Matchcode { get; set; }
    
    public string? Dimensionstext { get; set; }
    
    public decimal? Menge { get; set; }
    
    public int? MengeNKS { get; set; }
    
    public string? MengeBerechnung { get; set; }
    
    public string? MengeDimensionen { get; set; }
    
    public decimal? Umrechnungsfaktor { get; set; }
    
    public short IstEinmalmenge { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstEinmalmengeBool 
    {
        get => IstEinmalmenge == -1;
        set
        {
            if (value)
                IstEinmalmenge = -1;
            else
                IstEinmalmenge = 0;
        }
    }
    
    /// <summary>
    /// Times come as a decimal with a separate text property (Ruestzeittext/Ruestzeit and so on),
    /// and nothing here keeps each pair in step.
    /// </summary>
    public string? Ruestzeittext { get; set; }
    
    public decimal? Ruestzeit { get; set; }
    
    public string? Stueckzeittext { get; set; }

    public decimal? Stueckzeit { get; set; }
    
    public string? Pufferzeittext { get; set; }
    
    public decimal? Pufferzeit { get; set; }
    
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
    
    public short IstFixtermin { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstFixterminBool 
    {
        // Only -1 counts as true: a stored 1 reads as false, and assigning false writes 0.
        get => IstFixtermin == -1;
        set
        {
            if (value)
                IstFixtermin = -1;
            else
                IstFixtermin = 0;
        }
    }
    
    /// <summary>
    /// SollRuestzeit and IstRuestzeit sit beside Ruestzeit as separate nullable values, and no
    /// property here computes one from the others.
    /// </summary>
    public decimal? SollRuestzeit { get; set; }
    
    public decimal? IstRuestzeit { get; set; }
    
    public decimal? SollStueckzeit { get; set; }
    
    public decimal? IstStueckzeit { get; set; }
    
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

    /// <summary>
    /// PositionExtern is an int? with separate prefix and suffix strings and a
    /// PositionExternAnzeige string further down, and nothing here builds the display value from
    /// the other three.
    /// </summary>
    public int? PositionExtern { get; set; }

    public string? PositionExternPraefix { get; set; }

    public string? PositionExternSuffix { get; set; }

    public decimal? Lieferausgangsmenge { get; set; }

    public string? Transportzeittext { get; set; }

    public decimal? Transportzeit { get; set; }

    public string? AusfuehrungsArtAG { get; set; }

    public int? AuspraegungID { get; set; }

    public int? PlatzID { get; set; }

    public int? BelPosIDRessourcenliste { get; set; }

    public string? Materialteileart { get; set; }

    public string? Schwundart { get; set; }

    public decimal? Schwund { get; set; }
    
    public short IstCadFixPos { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstCadFixPosBool 
    {
        get => IstCadFixPos == -1;
        set
        {
            if (value)
                IstCadFixPos = -1;
            else
                IstCadFixPos = 0;
        }
    }
    
    public decimal? Planzeit { get; set; }
    
    public string? Ueberlappungtyp { get; set; }
    
    public decimal? Ueberlappungprozent { get; set; }
    
    public DateTime? Bedarfstermin { get; set; }
    
    public string? Planzeittext { get; set; }
    
    public string? PositionCAD { get; set; }
    
    public int? BelPosIdAP { get; set; }
    
    public string? RessourcenummerAP { get; set; }
    
    public int? Anzahl { get; set; }
    
    public string? FormelID { get; set; }
    
    /// <summary>
    /// DIM1 to DIM3 are independent nullable decimals, and nothing here ties them to Menge or
    /// MengeDimensionen.
    /// </summary>
    public decimal? DIM1 { get; set; }
    
    public decimal? DIM2 { get; set; }
    
    public decimal? DIM3 { get; set; }
    
    public int? Projektlager { get; set; }
    
    public string? Fremdfertiger { get; set; }
    
    public decimal? Leistungsgrad { get; set; }
    
    public string? BdeTerminalId { get; set; }
    
    public string? BdeMitarbeiter { get; set; }
    
    public int? PKonfigPosID { get; set; }
    
    public short? RessourceTypAg { get; set; }
    
    public string? RessourceNummerAg { get; set; }
    
    public string? PositionExternAnzeige { get; set; }
    
    /// <summary>
    /// KapazAnzahlMax and MindestmengeAG are non-nullable, so they read 0 on a new instance, where
    /// the nullable columns read null.
    /// </summary>
    public short KapazAnzahlMax { get; set; }
    
    public decimal MindestmengeAG { get; set; }
    
    public short Aktiv { get; set; }
    
    [SqlIgnoreProperty]
    public bool AktivBool 
    {
        // Same mapping as the other flags: true writes -1, false writes 0, and only -1 reads back
        // as true.
        get => Aktiv == -1;
        set
        {
            if (value)
                Aktiv = -1;
            else
                Aktiv = 0;
        }
    }
    

    #endregion


    #region implementisations

    public PpsFaBelegePositionenItem Clone()
    {
        // Shallow copy. Every property is a value type or string, so edits to the clone stay on
        // the clone.
        return (PpsFaBelegePositionenItem) MemberwiseClone();
    }

    #endregion
}
