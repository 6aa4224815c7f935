namespace belnetor.Sage100.Integration.Telrirel;

/// <summary>
/// One document position tied to a process position, with the year and number of its document.
/// </summary>
public class TelrirelBelegPosition
{
    /// <summary>
    /// Beleg ID
    /// </summary>
    public int BelId { get; set; }

    /// <summary>
    /// Belegjahr
    /// </summary>
    public short Belegjahr { get; set; }

    /// <summary>
    /// Belegnummer
    /// </summary>
    public int Belegnummer { get; set; }

    /// <summary>
    /// BelPosID = 0 (NULL) gibt die Überschriftenposition an.
    /// </summary>
    public int BelPosId { get; set; }

    /// <summary>
    /// VorgangspositionsID
    /// </summary>
    public int VorPosId { get; set; }

    /// <summary>
    /// Brutto-Einzelpreis der Position
    /// Objekttyp: decimal
    /// Länge: 4 Stellen nach dem Komma
    /// </summary>
    public decimal Einzelpreis { get; set; }
}
