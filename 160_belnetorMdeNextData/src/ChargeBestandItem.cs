/*
 * Carries the stock figures for one batch of an article variant, with expiry date, release status
 * and an optional quantity.
 */
using belnetor.Data;

#pragma warning disable CS8618

namespace belnetor.MdeNext.Data;

public class ChargeBestandItem
{
    public string Artikel { get; set; } = "";
    public int AuspraegungId { get; set; }
    public string Charge { get; set; } = "";
    public string? ChargeExtern { get; set; }
    public DateTime? Verfallsdatum { get; set; }
    public short? Freigabestatus { get; set; }
    public decimal Bestand { get; set; }
    public decimal? Menge { get; set; }
    public DateTime? ErstelltDatum { get; set; }
    /// <summary>
    /// Not mapped to a column and never set in this class.
    /// </summary>
    [SqlIgnoreProperty]
    public bool NewItem { get; set; }
}
