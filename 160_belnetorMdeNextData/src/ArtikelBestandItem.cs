/*
 * Holds one stock row for an article variant at one storage place, with optional batch and serial
 * number lists; only Artikelnummer starts non-null, and the other strings and both lists start as
 * null.
 */
using System.Collections.Generic;

namespace belnetor.MdeNext.Data;

public class ArtikelBestandItem
{
    public string Artikelnummer { get; set; } = "";

    public string Beziechnung1 { get; set; }

    public string Beziechnung2 { get; set; }

    public string Matchcode { get; set; }

    public int AuspraegungId { get; set; }

    public string Auspraegung1Text { get; set; }

    public string Auspraegung2Text { get; set; }

    public string AuspraegungText { get; set; }

    public decimal Bestand { get; set; }

    /// <summary>
    /// Formats with Dezimalstellen fraction digits under the current culture, e.g. Bestand 12.5
    /// with Dezimalstellen 2 gives 12.50.
    /// </summary>
    public string BestandDisplay => Bestand.ToString($"N{Dezimalstellen}");

    public short Mengeart { get; set; }

    public string Mengeneinheit { get; set; }

    public short Dezimalstellen { get; set; }

    public int LagerplatzId { get; set; }

    public string Kurzbezeichnung { get; set; }

    public bool IstSperrlager { get; set; }

    public List<ChargeBestandItem> Chargen { get; set; }

    public List<SeriennummerItem> Seriennummern { get; set; }
}
