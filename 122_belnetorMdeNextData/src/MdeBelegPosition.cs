/*
 * Represents one captured position of an MdeBeleg, mapped to a table. It keeps an in-memory tree
 * of Ladungstraeger and Referenzen, and each Referenz holds palettes, batches and serials. The
 * Set* methods fill article, storage-place and quantity data from lookup items, and put quantities
 * into the first Referenz, creating it when the list is empty. RestMenge and the Fullfilled flags
 * derive progress from the Parent beleg or from a linked SollBelegPosition. ToMengePosition and
 * ToGescanntePositionItems turn the tree into summary or per-scan rows, and UpdateKeys copies the
 * five key values down to every child.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;
using Newtonsoft.Json;

namespace belnetor.Mde.Next.Data;
#pragma warning disable 1591

/// <summary>
/// The five Key properties together identify a row, and children copy these same five values
/// through UpdateKeys; properties marked SqlIgnoreProperty are excluded from the table mapping and
/// exist only on the object.
/// </summary>
[SqlTableInstruction("abaMdeBelegePositionen", "MDE-Belegposition")]
public class MdeBelegPosition : UserDefinedFieldEntityBase
{
    #region Properties

    // Keys
    [Key]
    public short Mandant { get; set; }

    [Key]
    public string MachineID { get; set; }

    [Key]
    public int SessionID { get; set; }

    [Key]
    public long MdeBelID { get; set; }

    [Key]
    public int MdeBelPosID { get; set; }

    public int? PosIndex { get; set; }
    public string Artikelnummer { get; set; }
    public string EANNummer { get; set; }
    public int AuspraegungID { get; set; }
    public string Bezeichnung1 { get; set; }
    public string Bezeichnung2 { get; set; }

    /// <summary>
    /// Bezeichnung3 to Bezeichnung7 carry the SqlIgnoreProperty marker, unlike Bezeichnung1 and
    /// Bezeichnung2, and nothing in this class assigns them.
    /// </summary>
    [SqlIgnoreProperty]
    public string Bezeichnung3 { get; set; }

    [SqlIgnoreProperty]
    public string Bezeichnung4 { get; set; }

    [SqlIgnoreProperty]
    public string Bezeichnung5 { get; set; }

    [SqlIgnoreProperty]
    public string Bezeichnung6 { get; set; }

    [SqlIgnoreProperty]
    public string Bezeichnung7 { get; set; }

    public DateTime? Liefertermin { get; set; }
    public decimal? Menge { get; set; }
    public string Mengeneinheit { get; set; }
    public ArtikelMengenart? MengeArt { get; set; }
    public int LagerPlatzID { get; set; }
    public decimal? Einzelpreis { get; set; }
    public decimal? Rabatt { get; set; }
    public decimal? Rabattbetrag { get; set; }
    public short? Nachweispflicht { get; set; }
    public short? Chargenpflicht { get; set; }
    public short? Status { get; set; }
    public string MdeFehler { get; set; }
    public string Memo { get; set; }
    public decimal? Gesamtpreis { get; set; }
    public int? HerkunftsLPKennung { get; set; }
    public int? ZielLPKennung { get; set; }
    public decimal? MengeBasis { get; set; }
    public decimal? MengeVerarbeitet { get; set; }
    public string BearbeitetVon { get; set; }
    public int? SollbelegBelPosId { get; set; }
    public MdePositionsType PosType { get; set; }
    public string FarbeIdHex { get; set; }
    /// <summary>
    /// Stored as a short flag where -1 means true and 0 means false; IstEinzelpreisManuellBool is
    /// the boolean view of it.
    /// </summary>
    public short IstEinzelpreisManuell { get; set; }

    [SqlIgnoreProperty]
    public bool IstEinzelpreisManuellBool
    {
        // Only exactly -1 reads as true, so a stored 1 reads as false.
        get => IstEinzelpreisManuell == -1;
        set => IstEinzelpreisManuell = value ? (short)-1 : (short)0;
    }

    public short? StuecklistenTyp { get; set; }
    public int? MdeBelPosStID { get; set; }
    public decimal? MengeFaktor { get; set; }
    public short? IstErsatzartikel { get; set; }

    [SqlIgnoreProperty]
    public bool? IstErsatzartikelBool
    {
        // Three-state mapping: null stays null, -1 is true and any other stored value is false;
        // the setter writes -1, 0 or null.
        get => IstErsatzartikel is {} v ? v == -1 : null;
        set
        {
            if (value == null) IstErsatzartikel = null;
            else if (value == true) IstErsatzartikel = -1;
            else IstErsatzartikel = 0;
        }
    }

    public int? PalettenEtikettAnzahl { get; set; }
    public short? MitUebernameInArtikelstamm { get; set; }

    [SqlIgnoreProperty]
    public bool? MitUebernameInArtikelstammBool
    {
        // Same null, -1 and 0 mapping as IstErsatzartikelBool, applied to
        // MitUebernameInArtikelstamm.
        get => MitUebernameInArtikelstamm is {} v ? v == -1 : null;
        set
        {
            if (value == null) MitUebernameInArtikelstamm = null;
            else if (value == true) MitUebernameInArtikelstamm = -1;
            else MitUebernameInArtikelstamm = 0;
        }
    }

    public decimal? SollmengeHandelseinheitJePalette { get; set; }
    public DateTime? MdeErfassungBeginn { get; set; }
    public DateTime? MdeErfassungEnde { get; set; }
    public decimal? MdeErfassungDauer { get; set; }
    public DateTime? MdeErfassungPauseBeginn { get; set; }
    public DateTime? MdeErfassungPauseEnde { get; set; }
    public decimal? MdeErfassungPauseDauer { get; set; }
    public decimal? MengeBasisMin { get; set; }
    public decimal? MengeBasisMax { get; set; }
    public string ZielSeriennummer { get; set; }
    public decimal? MengeUmrechnung { get; set; }
    public short? MengeNKS { get; set; }
    public string MengeBasiseinheit { get; set; }
    public short? MengeBasisNKS { get; set; }
    public string InBearbeitung { get; set; }
    public short? SperrStatus { get; set; }
    public string ScanValue { get; set; }

    [SqlIgnoreProperty]
    public List<MdeBelegPosition> SubPositionen { get; set; } = new List<MdeBelegPosition>();

    private List<GescanntePositionItem> _gescanntePositionen;
    [SqlIgnoreProperty]
    public List<GescanntePositionItem> GescanntePositionen
    {
        // Creates an empty list on first read, so the getter never returns null, even after null
        // has been assigned.
        get => _gescanntePositionen ??=[];
        set => _gescanntePositionen = value;
    }

    [SqlIgnoreProperty]
    public List<MdeBelegPositionLadungstraeger> Ladungstraeger { get; set; } = new List<MdeBelegPositionLadungstraeger>();
    [SqlIgnoreProperty]
    public List<MdeBelegPositionReferenz> Referenzen { get; set; } = new List<MdeBelegPositionReferenz>();

    [SqlIgnoreProperty]
    public string AuspraegungText { get; set; }

    [SqlIgnoreProperty]
    public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();
    [SqlIgnoreProperty]
    public List<MdeBelegeBilderItem> Bilder { get; set; } = new List<MdeBelegeBilderItem>();
    [SqlIgnoreProperty]
    [JsonIgnore]
    public MdeBeleg Parent { get; set; }

    [SqlIgnoreProperty]
    public ArtikelItem ArtikelItem { get; set; }

    private ArtikelVariantenItem _artikelVariantItem;
    [SqlIgnoreProperty]
    [JsonIgnore]
    public ArtikelVariantenItem ArtikelVariantItem
    {
        get
        {
            if (_artikelVariantItem is null)
            {
                if (ArtikelItem is null) return null;
                // The variant is looked up by AuspraegungID on first read and cached. A null
                // ArtikelItem or a failed Find leaves the cache empty, so a later read tries
                // again. Once cached, the value stays until the setter replaces it, even if
                // AuspraegungID or ArtikelItem change.
                _artikelVariantItem = ArtikelItem.Varianten.Find(a => a.AuspraegungID == AuspraegungID);
            }
            return _artikelVariantItem;
        }
        set { _artikelVariantItem = value; }
    }

    [SqlIgnoreProperty]
    [JsonIgnore]
    public MengenCalculator MengenCalculator => new MengenCalculator(this);

    [SqlIgnoreProperty]
    [JsonIgnore]
    public PalettenPosItem PalettenPosItem
    {
        get
        {
            // Reads only the first palette of the first Referenz; null when there are no
            // references or that reference has no palettes.
            if(!Referenzen.Any()) return null;
            var pal=Referenzen.First().Paletten.FirstOrDefault();
            return pal?.PalettePosItem;
        }
    }

    [SqlIgnoreProperty]
    [JsonIgnore]
    public PalettenItem PaletteItem
    {
        get
        {
            // Same first-reference, first-palette rule as PalettenPosItem.
            if(!Referenzen.Any()) return null;
            var pal=Referenzen.First().Paletten.FirstOrDefault();
            return pal?.PaletteItem;
        }
    }

    [SqlIgnoreProperty]
    [JsonIgnore]
    public string PaletteItemBatchId
    {
        get
        {
            // Same first-reference, first-palette rule as PalettenPosItem.
            if(!Referenzen.Any()) return null;
            var pal=Referenzen.First().Paletten.FirstOrDefault();
            return pal?.BatchId;
        }
    }

    [SqlIgnoreProperty]
    public string KurzbezeichnungLagerplatz { get; set; }

    [SqlIgnoreProperty]
    public string KurzbezeichnungHerkunftsLPKennung { get; set; }

    [SqlIgnoreProperty]
    public LagerplaetzeItem Lagerplatz { get; set; }

    /// <summary>
    /// Has a private setter, so it changes only through SetHerkunftLagerplatz, which also keeps
    /// HerkunftsLPKennung and its Kurzbezeichnung in step.
    /// </summary>
    [SqlIgnoreProperty]
    public LagerplaetzeItem HerkunftLagerplatz { get; private set; }

    [SqlIgnoreProperty]
    [JsonIgnore]
    public MdeBelegPosition SollBelegPosition
    {
        get => _sollBelegPosition;
        set
        {
            _sollBelegPosition = value;
            // A non-null value replaces this position's UserDefinedFields with a clone of the Soll
            // position's fields; assigning null keeps the current fields.
            if (_sollBelegPosition is not null) UserDefinedFields = _sollBelegPosition.UserDefinedFields.Clone();
        }
    }

    [SqlIgnoreProperty]
    public FaBelegPositionItem FaBelegPosition { get; set; }
    /// <summary>
    /// A null RestMenge counts as 0, so a position without Parent, or one whose Parent is not a
    /// Soll beleg and has no Soll position, is reported as fulfilled.
    /// </summary>
    [SqlIgnoreProperty]
    public bool FullfilledOwnPosition => (RestMenge ?? 0) <= 0;

    [SqlIgnoreProperty]
    public bool Fullfilled => FullfilledOwnPosition || IsLockedByAnotherUser;

    /// <summary>
    /// A null RestMenge compares as false, so such positions are never overfilled.
    /// </summary>
    [SqlIgnoreProperty]
    public bool Overfilled => RestMenge < 0;

    [SqlIgnoreProperty]
    public decimal? MengeVerarbeitetLoaded { get; set; }

    private MdeBelegPosition _sollBelegPosition;
    [SqlIgnoreProperty]
    public decimal? RestMenge
    {
        get
        {
            // Parent is checked first, so even a linked SollBelegPosition yields null while Parent
            // is unset.
            if (Parent is null) return null;
            // The Soll position's remaining quantity is converted to base quantity with its own
            // MengeArt, then into this position's MengeArt. It recurses through any chain of Soll
            // positions, and a null remainder there counts as 0.
            if (SollBelegPosition is not null)
                return MengenCalculator.GetMenge(
                    SollBelegPosition.MengenCalculator.GetMengeBasis(SollBelegPosition.RestMenge ?? 0, SollBelegPosition.MengeArt.GetValueOrDefault(), false),
                    MengeArt.GetValueOrDefault(),
                    false);
            // For a Soll beleg the remainder is plain subtraction with nulls as 0; for example,
            // Menge 10 and MengeVerarbeitet 4 give 6.
            if (Parent.IstSollBelegBool)
                return (Menge ?? 0) - (MengeVerarbeitet ?? 0);
            return null;
        }
    }

    private MengeSuggestion _mengeBasisSuggested;
    [SqlIgnoreProperty]
    public MengeSuggestion MengeBasisSuggestions => _mengeBasisSuggested ??= new MengeSuggestion();

    [SqlIgnoreProperty]
    public bool IsLockedByAnotherUser => SperrStatus == 1 && !string.IsNullOrWhiteSpace(InBearbeitung) && InBearbeitung != Parent?.Bearbeiter;

    [SqlIgnoreProperty]
    public string InitialUserInput { get; set; }

    [SqlIgnoreProperty]
    [JsonIgnore]
    public BarCodeResult InitialBarcodeResult { get; set; }
    #endregion


    /// <summary>
    /// MemberwiseClone shares every reference field, so user-defined fields are cloned and both
    /// child lists replaced. A shallow clone has empty Ladungstraeger and Referenzen. In a deep
    /// clone the child copies get the clone as Parent. SubPositionen,
    /// GescanntePositionen, Bilder and Parameters stay shared.
    /// </summary>
    public MdeBelegPosition Clone(bool deep = true)
    {
        // The private caches _artikelVariantItem, _sollBelegPosition and _mengeBasisSuggested are
        // also copied by reference here.
        var ret = (MdeBelegPosition)MemberwiseClone();
        ret.UserDefinedFields = UserDefinedFields.Clone();
        ret.Ladungstraeger = new List<MdeBelegPositionLadungstraeger>();
        ret.Referenzen = new List<MdeBelegPositionReferenz>();
        if (!deep) return ret;
        foreach (var ld in Ladungstraeger)
        {
            var ldclone = ld.Clone();
            ldclone.Parent = ret;
            ret.Ladungstraeger.Add(ldclone);
        }
        foreach (var bpr in Referenzen)
        {
            var bprclone = bpr.Clone();
            bprclone.Parent = ret;
            ret.Referenzen.Add(bprclone);
        }
        return ret;
    }

    public void ResetMenge()
    {
        // Only Menge and MengeBasis, plus the references' own quantities, are reset;
        // MengeVerarbeitet and the units stay as they are.
        Menge = 0;
        MengeBasis = 0;
        foreach (var r in Referenzen) r.ResetMenge();
    }

    public void SetHerkunftLagerplatz(LagerplaetzeItem platz)
    {
        // A null place is ignored and the previous origin values remain.
        if (platz == null) return;

        HerkunftLagerplatz = platz;

        HerkunftsLPKennung = platz.PlatzID;
        KurzbezeichnungHerkunftsLPKennung = platz.Kurzbezeichnung;
    }

    public void SetLagerplatz(LagerplaetzeItem platz)
    {
        if (platz == null) return;
        Lagerplatz = platz;

        LagerPlatzID = platz.PlatzID;

        KurzbezeichnungLagerplatz = platz.Kurzbezeichnung;

    }

    public void SetZielLagerplatz(LagerplaetzeItem platz)
    {
        // An existing origin is kept; otherwise the current Lagerplatz becomes the origin first.
        // Example: position at A with no origin, SetZielLagerplatz(B) gives origin A and place B,
        // and a later call with C leaves origin A. A null platz leaves Lagerplatz unchanged even
        // if the origin was just set.
        SetHerkunftLagerplatz(HerkunftLagerplatz ?? Lagerplatz);
        SetLagerplatz(platz);
    }


    /// <summary>
    /// artVariant must not be null, since its AuspraegungID is read directly. Any existing
    /// references are replaced by one empty Referenz.
    /// </summary>
    public void SetArtikel(ArtikelItem artItem, ArtikelVariantenItem artVariant, ArtikelMengenart mengenart)
    {
        const decimal defaultMengenFaktor = 1;
        PosType = MdePositionsType.Artikel;
        ArtikelItem = artItem;
        ArtikelVariantItem = artVariant;

        // The calculator is built from the article, not from this position, so the unit data below
        // come from the article's own unit definitions.
        var calc = new MengenCalculator(ArtikelItem);

        AuspraegungID = ArtikelVariantItem.AuspraegungID;
        Artikelnummer = ArtikelItem.Artikelnummer;
        Bezeichnung1 = ArtikelItem.Bezeichnung1;
        Bezeichnung2 = ArtikelItem.Bezeichnung2;
        // Variant text is taken only when the article has a non-blank Variante value.
        AuspraegungText = string.IsNullOrWhiteSpace(artItem.Variante) ? null : ArtikelVariantItem.AuspraegungText;

        // The base unit and its decimals are always taken from the article's base-unit entry,
        // whatever mengenart is requested.
        var bme = calc.GetMengenItem(ArtikelMengenart.B_Basismengeneinheit);
        MengeBasiseinheit = bme.Me;
        MengeBasisNKS = bme.Nks;

        var me = calc.GetMengenItem(mengenart);
        MengeArt = me.Mengeart;
        MengeUmrechnung = me.Umrechnung;

        // set factor for default if needed
        if (MengeUmrechnung == 0) MengeUmrechnung = defaultMengenFaktor;
        Mengeneinheit = me.Me;
        MengeNKS = me.Nks;

        Referenzen = new List<MdeBelegPositionReferenz> { new MdeBelegPositionReferenz { Parent = this } };

        Chargenpflicht = artItem.Chargenpflicht;
        Nachweispflicht = artItem.Nachweispflicht;
        // The capture start is stamped at call time without milliseconds, so calling SetArtikel
        // again restarts it.
        MdeErfassungBeginn = DateTime.Now.StripMilliseconds();

        // Article user-defined fields are copied into this position's fields after the other
        // article data is set.
        artItem.UserDefinedFields.CopyTo(UserDefinedFields);
    }

    public void AddPalettePosition(PalettenItem pal, PalettenPosItem palPos, long? fromNve, short? fromBelegjahr)
    {
        const decimal defaultMengenFaktor = 1;
        // An empty position takes its article from the palette position, using the current
        // MengeArt or its default when null. A filled position accepts only the same article and
        // variant and throws ArgumentException otherwise.
        if (string.IsNullOrWhiteSpace(Artikelnummer) )
            SetArtikel(palPos.ArtikelItem, palPos.ArtikelVariant, MengeArt.GetValueOrDefault());
        else
        {
            if(Artikelnummer != palPos.Artikelnummer ||AuspraegungID != palPos.AuspraegungID) 
                throw new ArgumentException("PalPos has different artikelnummer!");
        }

        // New palette references are always attached to the first Referenz, which is created when
        // the list is empty.
        if (!Referenzen.Any()) Referenzen.Add(new MdeBelegPositionReferenz() { Parent = this });
        var bref = Referenzen[0];
        var refpal = new MdeBelegPositionReferenzPal
        {
            GescanntMitVersandeinheit = fromNve,
            GescanntMitBelegJahr = fromBelegjahr,
        };
        refpal.SetPalettePosition(pal, palPos);
        bref.Paletten.Add(refpal);
        // Zero or null conversion factors on the passed palPos are overwritten with 1, which
        // changes that object for every caller. This runs before the P_Preiseinheit product below,
        // so that product never gets a 0 or null factor from here.
        if ((palPos.MengeVKUmrechnung ?? 0) == 0) palPos.MengeVKUmrechnung = defaultMengenFaktor;
        if ((palPos.MengeVPUmrechnung ?? 0) == 0) palPos.MengeVPUmrechnung = defaultMengenFaktor;

        // The base unit with factor 1 is the default, and it stays for any MengeArt other than the
        // three handled below.
        MengeUmrechnung = defaultMengenFaktor;
        Mengeneinheit = palPos.MengeBasisEinheit;
        MengeNKS = palPos.MengeBasisNKS;
        MengeBasiseinheit = palPos.MengeBasisEinheit;
        MengeBasisNKS = palPos.MengeBasisNKS;

        // Recalculate using palpos
        if (MengeArt == ArtikelMengenart.B_LagerEinheit)
        {
            MengeUmrechnung = palPos.MengeLagerUmrechnung;
            Mengeneinheit = palPos.MengeLagerEinheit;
            MengeNKS = palPos.MengeLagerNKS;
        }
        if (MengeArt == ArtikelMengenart.V_Verkaufseinheit)
        {
            MengeUmrechnung = palPos.MengeVKUmrechnung;
            Mengeneinheit = palPos.MengeVKEinheit;
            MengeNKS = palPos.MengeVKNKS;
        }
        if (MengeArt == ArtikelMengenart.P_Preiseinheit)
        {
            // The price-unit factor is the product of the VK and VP factors; for example, VK 6 and
            // VP 4 give 24, and VK 0 and VP 12 give 1 × 12 = 12 after normalizing. The unit comes
            // from VP but the decimals from VK.
            MengeUmrechnung = palPos.MengeVKUmrechnung  * palPos.MengeVPUmrechnung;
            Mengeneinheit = palPos.MengeVPEinheit;
            MengeNKS = palPos.MengeVKNKS;
        }
        // The palette's storage place becomes the origin; a null place leaves the origin
        // unchanged.
        SetHerkunftLagerplatz(pal.LagerPlatz);
    }

    public void SetMenge(MengePosition menge)
    {
        // Menge is derived from the base quantity with the current MengeArt, so the unit must
        // already be set, for example by SetArtikel or SetMengeart, to get the intended Menge.
        MengeBasis = menge.MengeBasis;
        Menge = MengenCalculator.GetMenge(menge.MengeBasis, MengeArt.GetValueOrDefault(), false);

        if (!Referenzen.Any()) Referenzen.Add(new MdeBelegPositionReferenz() { Parent = this });
        var bref = Referenzen[0];
        bref.SetMenge(menge);
    }

    public void SetMengeart(MengenartItem mengenart)
    {
        // The existing MengeBasis, with null as 0, is converted into the new unit, and MengeBasis
        // itself is left unchanged. Only the first Referenz gets the new Menge.
        Menge = MengenCalculator.GetMenge(MengeBasis ?? 0, mengenart.Mengeart, false);
        MengeArt = mengenart.Mengeart;
        MengeUmrechnung = mengenart.Umrechnung;
        Mengeneinheit = mengenart.Me;
        MengeNKS = mengenart.Nks;

        if (!Referenzen.Any()) Referenzen.Add(new MdeBelegPositionReferenz() { Parent = this });
        var bpr = Referenzen[0];
        bpr.Menge = Menge;
    }

    public MengePosition ToMengePosition()
    {
        var sum = new MengePosition
        {
            LagerPlatzId = LagerPlatzID
        };
        // Each reference's quantities are merged into one summary that carries this position's
        // storage place.
        foreach (var r in Referenzen) sum.Merge(r.ToMengePosition());
        // Without a positive base quantity, the larger of the batch total and the serial count is
        // used; for example, batches of 3 and 2 with 4 serials give 5.
        if (sum.MengeBasis <= 0)
        {
            var chargenmenge = sum.Chargen.Values.Sum(a => a.Menge);
            var serienanzahl = sum.SerienNrn.Count;
            sum.MengeBasis = chargenmenge >= serienanzahl ? chargenmenge : serienanzahl;
        }
        return sum;
    }

    /// <summary>
    /// Parent must be set, since its keys and Empfaenger are read. The method returns one item per
    /// batch with positive Menge across all references, or else one item per serial with MengeBasis
    /// 1, or else a single item with the position's own MengeBasis. Batches win over serials:
    /// batches of 3 and 0 plus two serials give one item of 3.
    /// </summary>
    public List<GescanntePositionItem> ToGescanntePositionItems()
    {
        var ret = new List<GescanntePositionItem>();
        var gp = new GescanntePositionItem
        {
            Mandant = Parent.Mandant,
            MachineID = Parent.MachineID,
            MdeBelID = Parent.MdeBelID,
            MdeBelPosID = MdeBelPosID,
            Empfaenger = Parent.Empfaenger,
            Artikelnummer = Artikelnummer,
            AuspraegungId = AuspraegungID,
            MengeBasis = MengeBasis ?? 0,
            LagerPlatzId = LagerPlatzID,
            SollBelegMachineId = SollBelegPosition == null ? "" : SollBelegPosition?.MachineID,
            SollBelegMdeBelId = SollBelegPosition == null ? 0 : SollBelegPosition?.MdeBelID,
            SollBelegMdeBelPosId = SollBelegPosition == null ? 0 : SollBelegPosition?.MdeBelPosID,
            Versandeinheit = PalettenPosItem == null ? 0 : PalettenPosItem?.Versandeinheit,
            Belegjahr = PalettenPosItem == null ? 0 : PalettenPosItem?.Belegjahr,
            StID = PalettenPosItem?.StID
        };

        var seriennrn = Referenzen.SelectMany(a => a.Serien);
        var chargen = Referenzen.SelectMany(a => a.Chargen.Where(c => c.Menge > 0));
        if (chargen.Any())
        {
            foreach (var ch in chargen)
            {
                var gpv2 = gp.Clone();
                gpv2.Charge = ch.Charge;
                gpv2.MengeBasis = ch.Menge ?? 0;
                ret.Add(gpv2);
            }
        }
        else if (seriennrn.Any())
        {
            foreach (var sn in seriennrn)
            {
                var gpv2 = gp.Clone();
                gpv2.Seriennummer = sn.Seriennummer;
                gpv2.MengeBasis = 1;
                ret.Add(gpv2);
            }
        }
        else
        {
            ret.Add(gp);
        }

        return ret;
    }

    internal void UpdateKeys()
    {
        // Carriers get the five key values directly; each reference also gets them and then passes
        // them on to its own children through its UpdateKeys.
        foreach (var ld in Ladungstraeger)
        {
            ld.Mandant = Mandant;
            ld.MdeBelID = MdeBelID;
            ld.MachineID = MachineID;
            ld.MdeBelPosID = MdeBelPosID;
            ld.SessionID = SessionID;
        }
        foreach (var r in Referenzen)
        {
            r.Mandant = Mandant;
            r.MdeBelID = MdeBelID;
            r.MachineID = MachineID;
            r.MdeBelPosID = MdeBelPosID;
            r.SessionID = SessionID;
            r.UpdateKeys();
        }
    }

    [SqlIgnoreProperty]
    [JsonIgnore]
    public int SollPositionRouteIndex { get; set; } = 99999;


    /// <summary>
    /// Returns the same name as the second argument of the table attribute on the class.
    /// </summary>
    [SqlIgnoreProperty]
    public override string UserDefinedFieldsClassName => "MDE-Belegposition";
}
