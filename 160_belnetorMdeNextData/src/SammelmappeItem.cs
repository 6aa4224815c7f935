namespace belnetor.MdeNext.Data;

/// <summary>
/// A document folder entry. Schluessel together with Schluessel2 identifies what the folder belongs
/// to.
/// </summary>
public class SammelmappeItem
{
    /// <summary>
    /// Liefert oder setzt die ID der Sammelmappe
    /// </summary>
    public int ID { get; set; }

    /// <summary>
    /// Liefert oder setzt den Mandanten der Sammelmappe
    /// </summary>
    public short Mandant { get; set; }

    /// <summary>
    /// Liefert oder setzt dden Typ der Sammelmappe
    /// </summary>
    public short Typ { get; set; }

    /// <summary>
    /// Liefert oder setzt den Schluessel der Sammelmappe
    /// </summary>
    public string Schluessel { get; set; }

    /// <summary>
    /// Liefert oder setzt die Mappe
    /// </summary>
    public short Mappe { get; set; }

    /// <summary>
    /// Liefert oder setzt die Applikation
    /// </summary>
    public string Applikation { get; set; }

    /// <summary>
    /// Liefert oder setzt das Datum
    /// </summary>
    public DateTime Datum { get; set; }

    /// <summary>
    /// Liefert oder setzt den Benutzer
    /// </summary>
    public string Benutzer { get; set; }

    /// <summary>
    /// Liefert oder setzt den Titel
    /// </summary>
    public string Titel { get; set; }

    /// <summary>
    /// Liefert oder setzt die Quelle
    /// </summary>
    public string Quelle { get; set; }

    /// <summary>
    /// Liefert oder setzt das Dokument
    /// </summary>
    public string Dokument { get; set; }

    /// <summary>
    /// Liefert oder setzt der Memo
    /// </summary>
    public string Memo { get; set; }

    /// <summary>
    /// Liefert oder setzt die Optionen
    /// </summary>
    public short? Optionen { get; set; }

    /// <summary>
    /// Liefert oder setzt den Sekundaeren Schluessel
    /// </summary>
    public string Schluessel2 { get; set; }
}
