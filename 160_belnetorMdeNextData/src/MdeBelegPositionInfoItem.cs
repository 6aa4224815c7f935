/*
 * Expands one MdeBelegPosition into flat info rows, one per Charge and one per Seriennummer across
 * all of its Referenzen. FromMdeBelegPosition first fills a base row with the position's shared
 * fields, then clones it for each entry and sets only that entry's Charge or Seriennummer. When no
 * reference holds any entry, the base row itself is returned. The result therefore always has at
 * least one row.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;

namespace belnetor.MdeNext.Data;

public class MdeBelegPositionInfoItem
{
    public string MachineID { get; set; } = "";
    public short Mandant { get; set; }
    public int SessionID { get; set; }
    public long MdeBelID { get; set; }
    public int MdeBelPosID { get; set; }

    public int? PosIndex { get; set; }

    public MdePositionsType PosType { get; set; }

    public string? Artikelnummer { get; set; }

    public int AuspraegungID { get; set; }

    public string? AuspraegungText { get; set; }

    public string? Bezeichnung1 { get; set; }
    
    public decimal? Menge { get; set; }
    public string? Mengeneinheit { get; set; }
    /// <summary>
    /// A null Menge or Mengeneinheit is rendered as empty text, so Menge 5 with "kg" gives "5 kg",
    /// and both null give a single space.
    /// </summary>
    public string MengeBezeichnung => $"{Menge} {Mengeneinheit}";

    public string? Charge { get; set; }
    public string? Seriennummer { get; set; }
    /// <summary>
    /// Charge wins over Seriennummer, and whitespace-only values count as absent. Rows built by
    /// FromMdeBelegPosition set at most one of the two.
    /// </summary>
    public string? ChargeSerienBezeichnung
    {
        get
        {
            if (!string.IsNullOrWhiteSpace(Charge))
                return Charge;
            if (!string.IsNullOrWhiteSpace(Seriennummer))
                return Seriennummer;
            return null;
        }
    }

    public long? Versandeinheit { get; set; }
    
    public short? Belegjahr { get; set; }
    
    public string? Ladungstraeger { get; set; }

    /// <summary>
    /// This is a shallow copy. Every property is a string or a value type, so reassigning a
    /// property on the clone leaves the base row unchanged.
    /// </summary>
    public MdeBelegPositionInfoItem Clone() => (MdeBelegPositionInfoItem)this.MemberwiseClone();

    public static IEnumerable<MdeBelegPositionInfoItem> FromMdeBelegPosition(MdeBelegPosition mdePos)
    {
        var result = new List<MdeBelegPositionInfoItem>();

        var baseItem = new MdeBelegPositionInfoItem
        {
            Mandant = mdePos.Mandant,
            MachineID = mdePos.MachineID,
            SessionID = mdePos.SessionID,
            MdeBelID = mdePos.MdeBelID,
            MdeBelPosID = mdePos.MdeBelPosID,
            PosIndex = mdePos.PosIndex,
            PosType = mdePos.PosType,
            Artikelnummer = mdePos.Artikelnummer,
            AuspraegungID = mdePos.AuspraegungID,
            AuspraegungText = mdePos.AuspraegungText,
            Bezeichnung1 = mdePos.Bezeichnung1,
            Menge = mdePos.Menge,
            Mengeneinheit = mdePos.Mengeneinheit,
            Versandeinheit = mdePos.PaletteItem?.Versandeinheit,
            Belegjahr = mdePos.PaletteItem?.Belegjahr,
            Ladungstraeger = string.Join(", ", mdePos.Ladungstraeger
                .Where(a => a.Typ == MdeBelegPositionLadungstraeger.LadungstraegerTypen.Eingang)
                .Select(a => a.Ladungstraeger).Distinct())
        };

        // Rows are added in reference order, and within each reference its Chargen rows come
        // before its Serien rows.
        foreach (var referenz in mdePos.Referenzen)
        {
            foreach (var mdeCharge in referenz.Chargen)
            {
                var chargePos = baseItem.Clone();
                chargePos.Charge = mdeCharge.Charge;
                result.Add(chargePos);
            }

            foreach (var mdeSerie in referenz.Serien)
            {
                var seriePos = baseItem.Clone();
                seriePos.Seriennummer = mdeSerie.Seriennummer;
                result.Add(seriePos);
            }
        }

        // The base row is added only when the loops above produced nothing. This covers empty
        // Referenzen and references without any entries.
        if (
            !mdePos.Referenzen.SelectMany(a => a.Chargen).Any() &&
            !mdePos.Referenzen.SelectMany(a => a.Serien).Any()
        )
        {
            result.Add(baseItem);
        }

        return result;
    }
}
