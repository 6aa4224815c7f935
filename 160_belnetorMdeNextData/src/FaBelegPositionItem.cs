/*
 * Holds one work-step position of a production order: resource, work-step number, quantities,
 * piece times and capacity limits. RessourceNummerAg falls back to AGRessourceNummerAg whenever
 * its own stored value is empty. The AG-prefixed properties and BelAGPosID are excluded from the
 * column mapping and have to be set separately.
 */
#pragma warning disable CS8618

using belnetor.Data;

// ReSharper disable InconsistentNaming

namespace belnetor.MdeNext.Data;

public class FaBelegPositionItem
{
    public int BelPosID { get; set; }
    public int BelID { get; set; }
    [SqlIgnoreProperty]
    public int BelAGPosID { get; set; }
    public short Mandant { get; set; }
    public short? Position { get; set; }
    public int? BelIDNachfolger { get; set; }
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
    public bool IstEinmalmenge { get; set; }
    public decimal? SollStueckzeit { get; set; }
    public decimal? IstStueckzeit { get; set; }
    public string? Lagermengeneinheit { get; set; }
    public decimal? Sollmenge { get; set; }
    public decimal? Fertigungmenge { get; set; }
    public decimal? Istmenge { get; set; }
    public int? AuspraegungID { get; set; }
    public int? PlatzID { get; set; }
    public string? Materialteileart { get; set; }

    /// <summary>
    /// Not marked SqlIgnoreProperty, unlike the AGRessourceNummerAg value it falls back to.
    /// </summary>
    public string RessourceNummerAg
    {
        get
        {
            // Null, empty and whitespace-only values all count as unset, so a stored "  " returns
            // AGRessourceNummerAg instead; that fallback may itself be null.
            if (string.IsNullOrWhiteSpace(_ressourceNummerAg))
            {
                return AGRessourceNummerAg;
            }
            return _ressourceNummerAg;
        }
        set
        {
            // Stores the value unchanged, including whitespace, so reading it back can return the
            // fallback rather than the value just written.
            _ressourceNummerAg = value;
        }
    }
    private string? _ressourceNummerAg;
    public short KapazAnzahlMax { get; set; }
    public decimal MindestmengeAG { get; set; }
    public bool Aktiv { get; set; }
    
    [SqlIgnoreProperty] public string? AGMatchcode { get; set; }
    /// <summary>
    /// Only used as the fallback for RessourceNummerAg.
    /// </summary>
    [SqlIgnoreProperty] public string? AGRessourceNummerAg { get; set; }
}
