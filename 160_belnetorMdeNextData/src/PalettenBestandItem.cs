/*
 * Adds shipping unit, document year, StId and release status to article stock data.
 */
namespace belnetor.MdeNext.Data;

public class PalettenBestandItem : ArtikelBestandItem
{
    public long Versandeinheit { get; set; }

    public short BelegJahr { get; set; }

    public int StId { get; set; }

    /// <summary>
    /// Shows the shipping unit number as plain text.
    /// </summary>
    public string VersandeinheitDisplay { get => Versandeinheit.ToString(); }

    public short? Freigabestatus { get; set; }
}
