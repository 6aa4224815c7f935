/*
 * Represents a pallet position row with quantities in several units, weights and references, plus
 * in-memory lists of sub-positions, batches and serial numbers. ToMenge and SetMenge translate
 * between this entity and a MengePosition: ToMenge builds lowercase-keyed batch and serial
 * entries, and SetMenge writes the base quantity, a derived quantity, the batches and the serials
 * back. Clone deep-copies the three lists and recurses into sub-positions. Its extension fields
 * use the base name abaPalettePos.
 */
using belnetor.Data;
using System.Data;

namespace belnetor.MdeNext.Data;

[SqlTableInstruction("abaPalettenPos", "abaPalettePos")]
public class PalettenPosItem : UserDefinedFieldEntityBase
{
    [SqlIgnoreProperty]
    public string CollectionKey
    {
        get
        {
            // A position with a Versandeinheit gets a stable key, for example 100, 3 and 7 give
            // "100:3:7". When Versandeinheit is 0, each read returns a new Guid, so two reads of
            // the same unsaved position never give the same key.
            if (Versandeinheit != 0)
                return $"{Versandeinheit}:{Belegjahr}:{StID}";
            return Guid.NewGuid().ToString();
        }
    }

    /// <summary>
    /// Must be set by the caller for ArtikelVariant to find anything.
    /// </summary>
    [SqlIgnoreProperty]
    public ArtikelItem? ArtikelItem { get; set; }

    [SqlIgnoreProperty]
    public ArtikelVariantenItem? ArtikelVariant
    {
        get
        {
            // Returns the first variant whose AuspraegungID equals this position's, or null when
            // ArtikelItem is null or no variant matches.
            return ArtikelItem?.Varianten.FirstOrDefault(x => x.AuspraegungID == this.AuspraegungID);
        }
    }

    /// <summary>
    /// A null MengeBasis and a null batch Menge both become 0. Batch keys are lowercased, so two
    /// batches that differ only in case, such as "A1" and "a1", make Dictionary.Add throw an
    /// ArgumentException.
    /// </summary>
    public MengePosition ToMenge()
    {
        var m = new MengePosition
        {
            MengeBasis = MengeBasis ?? 0,
            Chargen = new Dictionary<string, ChargePosition>()
        };
        foreach (var ch in this.Chargen)
        {
            m.Chargen.Add(ch.Charge.ToLower(), new ChargePosition { Charge = ch.Charge, Menge = ch.Menge ?? 0 });
        }
        foreach (var sn in this.Serien)
        {
            // Relies on MengePosition providing SerienNrn, because the initializer above only
            // creates Chargen.
            m.SerienNrn.Add(sn.Seriennummer.ToLower(), new SerienNrPosition { SerienNr = sn.Seriennummer });
        }
        return m;
    }

    public void SetMenge(MengePosition menge)
    {
        MengeBasis = menge.MengeBasis;
        // Menge is derived from the base quantity by MengenCalculator for the position's MengeArt.
        // A null MengeArt falls back to kind 3.
        Menge = new MengenCalculator(this).GetMenge(MengeBasis ?? 0, (ArtikelMengenart)(MengeArt ?? 3), false);

        // Chargen setzen
        var oldCharge = Chargen.Select(a => a.Clone()).ToList();
        // The old batches are cloned before the list is cleared, so that a batch that still exists
        // keeps its GUID and running numbers when it is added back.
        Chargen.Clear();
        foreach (var ch in menge.Chargen)
        {
            // Matches case-insensitively, in line with the lowercase keys from ToMenge. Example:
            // an old "A1" with GUID g and an incoming "a1" with Menge 8 give one batch "A1", GUID
            // g, Menge 8, and an old "B2" not in menge is dropped.
            var chItem = oldCharge.FirstOrDefault(x => x.Charge.ToLower() == ch.Value.Charge.ToLower());
            if (chItem == null)
            {
                chItem = new PalettenPosChargenItem
                {
                    Charge = ch.Value.Charge,
                    Menge = ch.Value.Menge
                };
            }
            // Needed for reused batches, whose old Menge would otherwise remain. For newly built
            // ones it repeats the initializer.
            chItem.Menge = ch.Value.Menge;
            this.Chargen.Add(chItem);
        }

        // Serien setzen
        Serien.Clear();
        // The serials are rebuilt from scratch, and only Seriennummer is set on each new item.
        foreach (var sn in menge.SerienNrn)
        {
            Serien.Add(new PalettenPosSerienNrItem { Seriennummer = sn.Value.SerienNr });
        }
    }

    /// <summary>
    /// Diese Methode erstellt eine Kopie der jetzigen Palettenposition
    /// </summary>
    public PalettenPosItem Clone()
    {
        // MemberwiseClone alone would leave both objects sharing the three lists. Each list is
        // replaced with new clones, and SubPositionen recurses to any depth, while ArtikelItem is
        // still shared by reference.
        var x = (PalettenPosItem)MemberwiseClone();
        x.SubPositionen = new List<PalettenPosItem>();
        x.SubPositionen.AddRange(this.SubPositionen.Select(a => a.Clone()));
        x.Chargen = new List<PalettenPosChargenItem>();
        x.Chargen.AddRange(this.Chargen.Select(a => a.Clone()));
        x.Serien = new List<PalettenPosSerienNrItem>();
        x.Serien.AddRange(this.Serien.Select(a => a.Clone()));
        return x;
    }

    /// <summary>
    /// Liefert den Basisnamen für die Erweiterungsfelder
    /// </summary>
    public override string UserDefinedFieldsClassName { get { return "abaPalettePos"; } }

    #region Table Fields

    [Key]
    public short Mandant { get; set; }

    [Key]
    public long Versandeinheit { get; set; }

    [Key]
    public short Belegjahr { get; set; }

    /// <summary>
    /// Part of the key and, together with Versandeinheit and Belegjahr, of CollectionKey.
    /// </summary>
    [Key]
    public int StID { get; set; }

    public int? ReferenzStID { get; set; }

    public short? StuecklistenTyp { get; set; }

    public short StuecklistenAndruck { get; set; }

    [SqlIgnoreProperty]
    public bool StuecklistenAndruckBool
    {
        // Only -1 counts as true. The setter writes only -1 or 0, so any other stored value reads
        // as false.
        get { return this.StuecklistenAndruck == -1; }
        set
        {
            if (value)
                this.StuecklistenAndruck = -1;
            else
                this.StuecklistenAndruck = 0;
        }
    }

    public int? AuspraegungID { get; set; }

    public string Bezeichnung1 { get; set; }

    public string Bezeichnung2 { get; set; }

    public decimal? Menge { get; set; }

    public decimal? MengeHandelseinheiten { get; set; }

    public decimal? MengeVerbrauchereinheiten { get; set; }

    public string Mengeneinheit { get; set; }

    public string MEHandelseinheit { get; set; }

    public string MEVerbrauchereinheit { get; set; }

    public string ReferenzArtikelnummer { get; set; }

    public decimal? Nettogewicht { get; set; }

    public decimal? Bruttogewicht { get; set; }

    public decimal? Taragewicht { get; set; }

    public string EANHandelseinheitIndustrie { get; set; }

    public string EANHandelseinheit { get; set; }

    public string EANVerbrauchereinheit { get; set; }

    public int? AnzahlIEKartonProLage { get; set; }

    public int? AnzahlLagen { get; set; }

    public string Langtext { get; set; }

    /// <summary>
    /// Defaults to an empty string so that a new position starts with an article number that is not
    /// null.
    /// </summary>
    public string Artikelnummer { get; set; } = "";

    public string StatusBearbeiter { get; set; }

    public DateTime? StatusDatum { get; set; }

    public Guid GUID { get; set; }

    public decimal? UrsprungsMenge { get; set; }

    public string UrsprungsME { get; set; }

    public long? UrsprungsVersandeinheit { get; set; }

    public short? UrsprungsBelegJahr { get; set; }

    public short? MengeArt { get; set; }

    public decimal? MengeBasis { get; set; }

    public string MengeBasisEinheit { get; set; }

    public short? MengeBasisNKS { get; set; }

    public decimal? MengeVKUmrechnung { get; set; }

    public string MengeVKEinheit { get; set; }

    public short? MengeVKNKS { get; set; }

    public decimal? MengeEKUmrechnung { get; set; }

    public string MengeEKEinheit { get; set; }

    public short? MengeEKNKS { get; set; }

    public decimal? MengeLagerUmrechnung { get; set; }

    public string MengeLagerEinheit { get; set; }

    public short? MengeLagerNKS { get; set; }

    public decimal? MengeVPUmrechnung { get; set; }

    public string MengeVPEinheit { get; set; }

    public short? MengeVPNKS { get; set; }

    public short? MengeartHandelseinheit { get; set; }

    public decimal? MengeHandelseinheitUmrechnung { get; set; }

    public decimal? MengeVerbrauchereinheitenJeHandelseinheit { get; set; }

    public short? MengeartVerbrauchereinheit { get; set; }

    public float? MengeVerbrauchereinheitUmrechnung { get; set; }

    public decimal? GewichtBasisNetto { get; set; }

    public decimal? GewichtBasisBrutto { get; set; }

    public decimal? GewichtLMENetto { get; set; }

    public decimal? GewichtLMEBrutto { get; set; }

    public decimal? GewichtVKNetto { get; set; }

    public decimal? GewichtVKBrutto { get; set; }

    public decimal? GewichtVPNetto { get; set; }

    public decimal? GewichtVPBrutto { get; set; }

    public decimal? LageHoehe { get; set; }

    public int? ReferenzBelPosStID { get; set; }

    public int? ZielFaBelID { get; set; }

    public int? ZielFaBelPosID { get; set; }

    public int? UrsprungsStId { get; set; }
    #endregion

    #region Additional Fields
    /// <summary>
    /// Kept in memory only. Clone deep-copies all three lists, and SetMenge rewrites Chargen and
    /// Serien.
    /// </summary>
    [SqlIgnoreProperty]
    public List<PalettenPosItem> SubPositionen { get; set; } = new List<PalettenPosItem>();

    [SqlIgnoreProperty]
    public List<PalettenPosChargenItem> Chargen { get; set; } = new List<PalettenPosChargenItem>();

    [SqlIgnoreProperty]
    public List<PalettenPosSerienNrItem> Serien { get; set; } = new List<PalettenPosSerienNrItem>();

    #endregion
}
