/*
 * Holds one production order header with its positions and time feedback entries, and builds
 * display strings from its quantity and unit fields.
 */
using belnetor.Data;

// ReSharper disable InconsistentNaming

namespace belnetor.MdeNext.Data;

public class FaBelegItem
{
    public short Mandant { get; set; }
    public int BelId { get; set; }
    public string? Artikelnummer { get; set; }
    public int AuspraegungId { get; set; }
    public string? Matchcode { get; set; }
    public string? Projektnummer { get; set; }
    public decimal Fertigungmenge { get; set; }
    public decimal Istmenge { get; set; }
    public string? Lagermengeneinheit { get; set; }
    public short DezimalstellenLager { get; set; }
    public short IstBeendet { get; set; }
    public short IstEingelastet { get; set; }
    public int PlatzID { get; set; }
    public string? Memo { get; set; }
    public DateTime? Sollstarttermin { get; set; }
    
    /// <summary>
    /// Both lists start empty and are not mapped to columns; nothing here fills them.
    /// </summary>
    [SqlIgnoreProperty]
    public List<FaBelegPositionItem> Positions { get; set; } = new();
    
    [SqlIgnoreProperty] public List<MdeRueckMeldungenItem> MdeRueckmeldungen { get; set; } = new();
    [SqlIgnoreProperty]
    public string ArtikelnummerMatchcodeShow => $"{this.Artikelnummer} • {this.Matchcode}";
    [SqlIgnoreProperty]
    public string FertigungsMengeShow =>
        $"{this.Fertigungmenge.ToString($"N{this.DezimalstellenLager}")} {this.Lagermengeneinheit}";

    /// <summary>
    /// Returns the first feedback entry whose IsRunning flag is true, or null when there is none or
    /// the list is null.
    /// </summary>
    public MdeRueckMeldungenItem? GetRunningZeitRueckmeldung()
    {
        if (this.MdeRueckmeldungen is null)
            return null;

        return this.MdeRueckmeldungen.FirstOrDefault(r => r.IsRunning);
    }

    [SqlIgnoreProperty]
    public LagerplaetzeItem? LagerplatzItem { get; set; }
    [SqlIgnoreProperty]
    public string SollMengeFormated => this.Fertigungmenge.ToString($"N{DezimalstellenLager}") ?? "";
}
