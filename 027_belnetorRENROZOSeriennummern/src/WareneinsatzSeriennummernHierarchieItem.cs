/*
 * Holds one node of a serial-number usage tree as read by GetHierarchieIn and GetHierarchieOut.
 * Dapper fills it by column name from the table-function columns and the joined article, serial,
 * variant and feedback data.
 */
#nullable disable
using System;

namespace belnetor.RENROZO.Seriennummern;

public class WareneinsatzSeriennummernHierarchieItem
{
    /// <summary>
    /// A row number ordered by KeyValue within one query result, not a stored key.
    /// </summary>
    public int ID { get; set; }
    public int? WareneinsatzID { get; set; }
    public short Mandant { get; set; }
    public int BelID { get; set; }
    public string Artikelnummer { get; set; }
    public int AuspraegungID { get; set; }
    public string Seriennummer { get; set; }
    public string KeyValue { get; set; }
    public decimal MengeFM { get; set; }
    public string WEArtikelnummer { get; set; }
    public int WEAuspraegungID { get; set; }
    public string WESeriennummer { get; set; }
    public string WEKeyValue { get; set; }
    public decimal MengeMA { get; set; }
    public float? Faktor { get; set; }
    public float? FaktorToFirstLevel { get; set; }
    public string KeyValueFirstLevel { get; set; }
    public string KeyValueLevel { get; set; }
    public short? Level { get; set; }
    public string LevelIndex { get; set; }
    public bool? MitAufloesenWareneinsatz { get; set; }
    /// <summary>
    /// LevelIndex with each part normalised to int and a leading "0." removed, e.g. "0.01" becomes
    /// "1".
    /// </summary>
    public string Ebene { get; set; }

    // aus ELBELORArtikel (FM)
    public string Matchcode { get; set; }
    public string AuspraegungText { get; set; }
    public string Warennummer { get; set; }
    public DateTime? Verfallsdatum { get; set; }
    public int DezimalstellenBasis { get; set; }
    public string Basismengeneinheit { get; set; }
    public int FreigabeStatus { get; set; }
    public string FreigabeStatusShow { get; set; }

    // aus ELBELORArtikel (WE)
    public string WEMatchcode { get; set; }
    public string WEAuspraegungText { get; set; }
    public string WEWarennummer { get; set; }
    public int WEDezimalstellenBasis { get; set; }
    public string WEBasismengeneinheit { get; set; }
    public DateTime? WEVerfallsdatum { get; set; }
    public int WEFreigabeStatus { get; set; }
    public string WEFreigabeStatusShow { get; set; }

    // über Rueckmeldung
    public DateTime Datum { get; set; }
    /// <summary>
    /// The Meldung of that same latest feedback.
    /// </summary>
    public string Bemerkungen { get; set; }

    public byte[] Timestamp { get; set; }
}
