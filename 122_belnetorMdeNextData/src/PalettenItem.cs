/*
 * A pallet record that holds a tree of child pallets, each with its own positions and load
 * carriers, and identifies pallets by a "Versandeinheit:Belegjahr" key string. GetPalette,
 * ContainsNonZeroPositionen, Clone, DropZeroPositions and SyncBestand all recurse through
 * ChildPaletten. DropZeroPositions builds a pruned deep copy and then calls SyncBestand on it, so
 * the copy's in-stock flag matches what is left. Yes/no columns are stored as short, with -1
 * meaning true, and are read through Bool wrappers tagged SqlIgnoreProperty, as are the computed
 * and navigation members.
 */
using belnetor.Extensions.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace belnetor.Mde.Next.Data
{
  /// <summary>
  /// The second attribute argument is the same string that UserDefinedFieldsClassName returns.
  /// </summary>
  [SqlTableInstruction("abaPaletten", "abaPalette")]
  public class PalettenItem : UserDefinedFieldEntityBase
  {
    /// <summary>
    /// Builds the same text as PalKey through the static GetCollectionKey; for example,
    /// Versandeinheit 1234 and Belegjahr 7 give "1234:7".
    /// </summary>
    [SqlIgnoreProperty]
    public string CollectionKey
    {
      get { return GetCollectionKey(Versandeinheit, Belegjahr); }
    }

    /// <summary>
    /// Excluded from JSON, so a serialized tree reaches children only through ChildPaletten and not
    /// through this back link.
    /// </summary>
    [SqlIgnoreProperty]
    [JsonIgnore]
    public PalettenItem VaterPalette { get; set; }
    [SqlIgnoreProperty]
    public LagerplaetzeItem LagerPlatz { get; set; }

    /// <summary>
    /// True only with no children and exactly one own position. A pallet with zero positions is
    /// neither simple nor mixed, and neither is a pallet that has children and one position.
    /// </summary>
    [SqlIgnoreProperty]
    public bool IsSimplePalette
    {
      get { return !ChildPaletten.Any() && Positionen.Count == 1; }
    }

    /// <summary>
    /// Counts only this pallet's own positions; positions on child pallets do not make it mixed.
    /// </summary>
    [SqlIgnoreProperty]
    public bool IsMischPalette
    {
      get { return Positionen.Count > 1; }
    }

    [SqlIgnoreProperty]
    public string PalKey
    {
      get { return string.Format("{0}:{1}", Versandeinheit, Belegjahr); }
    }

    /// <summary>
    /// Equal to PalKey, so GetPalette matches against the "Versandeinheit:Belegjahr" form, not
    /// against VersandeinheitFormatiert.
    /// </summary>
    [SqlIgnoreProperty]
    public string VersandeinheitDisplay
    {
      get { return this.PalKey; }
    }

    /// <summary>
    /// A depth-first search that checks this node before its children, in list order. It returns
    /// the first match found and null when no pallet in the subtree has the given key.
    /// </summary>
    public PalettenItem GetPalette(string versandeinheitDisplay)
    {
      if (this.PalKey == versandeinheitDisplay)
        return this;
      foreach (var child in this.ChildPaletten)
      {
        var childPal = child.GetPalette(versandeinheitDisplay);
        if (childPal != null)
          return childPal;
      }
      return null;
    }

    /// <summary>
    /// Static, so callers can build the lookup key from the two values without an instance; it
    /// gives the same text as PalKey and CollectionKey.
    /// </summary>
    public static string GetCollectionKey(long versandeinheit, short belegjahr)
    {
      return string.Format("{0}:{1}", versandeinheit, belegjahr);
    }

    public override string UserDefinedFieldsClassName
    {
      get { return "abaPalette"; }
    }

    /// <summary>
    /// MemberwiseClone copies scalar values and shares references such as VaterPalette and
    /// LagerPlatz. The three lists are then replaced with new lists of cloned elements, so editing
    /// the copy's tree leaves the original untouched. Each cloned child keeps the VaterPalette
    /// reference it had, which points to the original parent.
    /// </summary>
    public PalettenItem Clone()
    {
      var result = (PalettenItem)this.MemberwiseClone();
      result.ChildPaletten = new List<PalettenItem>();
      result.ChildPaletten.AddRange(ChildPaletten.Select(a => a.Clone()));
      result.Positionen = new List<PalettenPosItem>();
      result.Positionen.AddRange(Positionen.Select(a => a.Clone()));
      result.Ladungstraegern = new List<PalettenLadungstraegerItem>();
      result.Ladungstraegern.AddRange(Ladungstraegern.Select(a => a.Clone()));
      return result;
    }

    /// <summary>
    /// True when any position here or in any descendant has MengeBasis above zero; zero and
    /// negative quantities both count as empty. Exists stops at the first hit.
    /// </summary>
    public bool ContainsNonZeroPositionen()
    {
      if (Positionen.Exists(a => a.MengeBasis > 0))
        return true;
      if (this.ChildPaletten.Exists(a => a.ContainsNonZeroPositionen()))
        return true;
      return false;
    }

    /// <summary>
    /// Children are pruned recursively first, and a child is kept only if its pruned subtree still
    /// has a positive quantity. Own positions with MengeBasis of zero or less are dropped, the rest
    /// are cloned, and all load carriers are copied. The root copy is returned even when nothing
    /// remains. Example: own quantities 0 and 5 plus one child holding only 0 yield a copy with one
    /// position (5) and no children.
    /// </summary>
    public PalettenItem DropZeroPositions()
    {
      var clonedItem = (PalettenItem)this.MemberwiseClone();
      clonedItem.ChildPaletten = new List<PalettenItem>();
      foreach (var child in this.ChildPaletten)
      {
        var clonedChild = child.DropZeroPositions();
        if (clonedChild.ContainsNonZeroPositionen())
          clonedItem.ChildPaletten.Add(clonedChild);
      }
      clonedItem.Positionen = new List<PalettenPosItem>();
      foreach (var pos in Positionen.Where(a => a.MengeBasis > 0))
        clonedItem.Positionen.Add(pos.Clone());
      clonedItem.Ladungstraegern = new List<PalettenLadungstraegerItem>();
      clonedItem.Ladungstraegern.AddRange(Ladungstraegern.Select(a => a.Clone()));
      // Runs after the lists are rebuilt, so the in-stock check sees the pruned positions and
      // children. Each recursive call has already synced its own child copy.
      clonedItem.SyncBestand();
      return clonedItem;
    }

    /// <summary>
    /// Only ever clears IstInBestand; it never sets it back to -1.
    /// </summary>
    public void SyncBestand()
    {
      if (!IstInBestandBool)
        return; // bereits aus Bestand entfernt
      if (Positionen.Exists(p => p.MengeBasis > 0))
        return; // ist noch in Bestand
      // Children are synced before the check below, so an emptied child is cleared first and can
      // then let its parent clear too. Example: an in-stock parent whose positions are all 0, with
      // one in-stock child that has only zero positions and no children; the child is set to 0,
      // then the parent. When a positive own position returns early above, the children are not
      // visited.
      foreach (var child in ChildPaletten)
        child.SyncBestand();
      if (!ChildPaletten.Exists(p => p.IstInBestandBool))
        IstInBestand = 0;
    }

    /// <summary>
    /// Mandant, Versandeinheit and Belegjahr together carry the Key attribute. PalKey and
    /// CollectionKey omit Mandant, so pallets that differ only in Mandant produce the same key
    /// string.
    /// </summary>
    [Key]
    public short Mandant { get; set; }
    [Key]
    public long Versandeinheit { get; set; }
    [Key]
    public short Belegjahr { get; set; }
    public int PalID { get; set; }
    public DateTime? Herstellungsdatum { get; set; }
    public string HergestelltVon { get; set; }
    /// <summary>
    /// A tri-state flag. IstFreigegebenBool maps null to null and -1 to true, and any other value,
    /// including 1, reads as false. Its setter writes only null, -1 or 0.
    /// </summary>
    public short? IstFreigegeben { get; set; }
    [SqlIgnoreProperty]
    public bool? IstFreigegebenBool
    {
      get { return this.IstFreigegeben == null ? (bool?)null : this.IstFreigegeben == -1; }
      set { if (value == null) this.IstFreigegeben = null; else if (value.Value) this.IstFreigegeben = -1; else IstFreigegeben = 0; }
    }
    public DateTime? Freigabedatum { get; set; }
    public string FreigegebenVon { get; set; }
    public int? ProdAuftragNr { get; set; }
    public string MaschinenNr { get; set; }
    public int? ZielLagerplatzID { get; set; }
    public int? SchichtID { get; set; }
    public short? Schichtart { get; set; }
    public short? Schichtnummer { get; set; }
    public decimal? Nettogewicht { get; set; }
    public decimal? Bruttogewicht { get; set; }
    public decimal? Taragewicht { get; set; }
    public DateTime? GedrucktDatum { get; set; }
    public DateTime? GescanntDatum { get; set; }
    public string Transporteinheit { get; set; }
    public short? Sperrgrund { get; set; }
    /// <summary>
    /// A non-nullable flag; the wrapper reads only -1 as true, so a stored 1 reads as false.
    /// </summary>
    public short IstAnbruchPalette { get; set; }
    [SqlIgnoreProperty]
    public bool IstAnbruchPaletteBool
    {
      get { return IstAnbruchPalette == -1; }
      set { if (value) IstAnbruchPalette = -1; else IstAnbruchPalette = 0; }
    }
    public short IstScanVerarbeitet { get; set; }
    [SqlIgnoreProperty]
    public bool IstScanVerarbeitetBool
    {
      get { return IstScanVerarbeitet == -1; }
      set { if (value) IstScanVerarbeitet = -1; else IstScanVerarbeitet = 0; }
    }
    public short IstGeloescht { get; set; }
    [SqlIgnoreProperty]
    public bool IstGeloeschtBool
    {
      get { return IstGeloescht == -1; }
      set { if (value) IstGeloescht = -1; else IstGeloescht = 0; }
    }
    /// <summary>
    /// Read by SyncBestand through IstInBestandBool to decide whether the pallet still counts as in
    /// stock.
    /// </summary>
    public short IstInBestand { get; set; }
    [SqlIgnoreProperty]
    public bool IstInBestandBool
    {
      get { return IstInBestand == -1; }
      set { if (value) IstInBestand = -1; else IstInBestand = 0; }
    }
    public int? LagerplatzID { get; set; }
    public int? LetzteInventurBelegID { get; set; }
    public string Langtext { get; set; }
    public string StatusBearbeiter { get; set; }
    public DateTime? StatusDatum { get; set; }
    public short Aktiv { get; set; }
    [SqlIgnoreProperty]
    public bool AktivBool
    {
      get { return Aktiv == -1; }
      set { if (value) Aktiv = -1; else Aktiv = 0; }
    }
    public Guid GUID { get; set; }
    public int? LfdNummerInFA { get; set; }
    public short IstMDERequest { get; set; }
    [SqlIgnoreProperty]
    public bool IstMDERequestBool
    {
      get { return IstMDERequest == -1; }
      set { if (value) IstMDERequest = -1; else IstMDERequest = 0; }
    }
    public string Bestellnummer { get; set; }
    public int? AktuelleInventurBelegID { get; set; }
    public short IstVerarbeitet2Fertigmeldung { get; set; }
    [SqlIgnoreProperty]
    public bool IstVerarbeitet2FertigmeldungBool
    {
      get { return IstVerarbeitet2Fertigmeldung == -1; }
      set { if (value) IstVerarbeitet2Fertigmeldung = -1; else IstVerarbeitet2Fertigmeldung = 0; }
    }
    public int? PalettenEtikettenJob { get; set; }
    public int? VorIdEk { get; set; }
    public int? VorIdVk { get; set; }
    public string Kunde { get; set; }
    public string KundeMatchcode { get; set; }
    public string KundeName1 { get; set; }
    public string KundeName2 { get; set; }
    public int? KundeAdressNr { get; set; }
    public string KundeAnrede { get; set; }
    public string KundeZusatz { get; set; }
    public string KundeStrasse { get; set; }
    public string KundeLand { get; set; }
    public string KundePLZ { get; set; }
    public string KundeOrt { get; set; }
    public string KundeILN { get; set; }
    public string Lieferant { get; set; }
    public string LieferantMatchcode { get; set; }
    public string LieferantName1 { get; set; }
    public string LieferantName2 { get; set; }
    public int? LieferantAdressNr { get; set; }
    public string LieferantAnrede { get; set; }
    public string LieferantZusatz { get; set; }
    public string LieferantStrasse { get; set; }
    public string LieferantLand { get; set; }
    public string LieferantPLZ { get; set; }
    public string LieferantOrt { get; set; }
    public string LieferantILN { get; set; }
    public short? IstManuellGescannt { get; set; }
    [SqlIgnoreProperty]
    public bool? IstManuellGescanntBool
    {
      get { return this.IstManuellGescannt == null ? (bool?)null : this.IstManuellGescannt == -1; }
      set { if (value == null) this.IstManuellGescannt = null; else if (value.Value) this.IstManuellGescannt = -1; else IstManuellGescannt = 0; }
    }
    public short IstScanVerarbeitetFehler { get; set; }
    [SqlIgnoreProperty]
    public bool IstScanVerarbeitetFehlerBool
    {
      get { return IstScanVerarbeitetFehler == -1; }
      set { if (value) IstScanVerarbeitetFehler = -1; else IstScanVerarbeitetFehler = 0; }
    }
    public string ScanVerarbeitetMeldung { get; set; }
    public short IstVerarbeitet2FertigmeldungFehler { get; set; }
    [SqlIgnoreProperty]
    public bool IstVerarbeitet2FertigmeldungFehlerBool
    {
      get { return IstVerarbeitet2FertigmeldungFehler == -1; }
      set { if (value) IstVerarbeitet2FertigmeldungFehler = -1; else IstVerarbeitet2FertigmeldungFehler = 0; }
    }
    public string Verarbeitet2FertigmeldungMeldung { get; set; }
    public string RFID { get; set; }
    public DateTime? RFIDGeprueftDatum { get; set; }
    /// <summary>
    /// Plain parent key columns; nothing in this class keeps them in step with VaterPalette or
    /// ChildPaletten.
    /// </summary>
    public long? VaterVersandeinheit { get; set; }
    public short? VaterBelegjahr { get; set; }
    public int? BelIDEK { get; set; }
    public string BelegnummerEK { get; set; }
    public int? BelIDVK { get; set; }
    public string BelegnummerVK { get; set; }
    public decimal? Hoehe { get; set; }
    public int? BewegungsId { get; set; }
    public int? PpsVkVerursacherBelPosID { get; set; }
    public short? VaterPosIndex { get; set; }
    public int? AnzahlLagen { get; set; }
    public int? AnzahlIEKartonProLage { get; set; }
    public decimal? Laenge { get; set; }
    public decimal? Breite { get; set; }
    /// <summary>
    /// This and the following manual-entry flags use the same null, -1 and 0 mapping as
    /// IstFreigegebenBool.
    /// </summary>
    public short? IstAnzahlLagenManuell { get; set; }
    [SqlIgnoreProperty]
    public bool? IstAnzahlLagenManuellBool
    {
      get { return this.IstAnzahlLagenManuell == null ? (bool?)null : this.IstAnzahlLagenManuell == -1; }
      set { if (value == null) this.IstAnzahlLagenManuell = null; else if (value.Value) this.IstAnzahlLagenManuell = -1; else IstAnzahlLagenManuell = 0; }
    }
    public short? IstAnzahlIEKartonProLageManuell { get; set; }
    [SqlIgnoreProperty]
    public bool? IstAnzahlIEKartonProLageManuellBool
    {
      get { return this.IstAnzahlIEKartonProLageManuell == null ? (bool?)null : this.IstAnzahlIEKartonProLageManuell == -1; }
      set { if (value == null) this.IstAnzahlIEKartonProLageManuell = null; else if (value.Value) this.IstAnzahlIEKartonProLageManuell = -1; else IstAnzahlIEKartonProLageManuell = 0; }
    }
    public short? IstHoeheManuell { get; set; }
    [SqlIgnoreProperty]
    public bool? IstHoeheManuellBool
    {
      get { return this.IstHoeheManuell == null ? (bool?)null : this.IstHoeheManuell == -1; }
      set { if (value == null) this.IstHoeheManuell = null; else if (value.Value) this.IstHoeheManuell = -1; else IstHoeheManuell = 0; }
    }
    public short? IstLaengeManuell { get; set; }
    [SqlIgnoreProperty]
    public bool? IstLaengeManuellBool
    {
      get { return this.IstLaengeManuell == null ? (bool?)null : this.IstLaengeManuell == -1; }
      set { if (value == null) this.IstLaengeManuell = null; else if (value.Value) this.IstLaengeManuell = -1; else IstLaengeManuell = 0; }
    }
    public short? IstBreiteManuell { get; set; }
    [SqlIgnoreProperty]
    public bool? IstBreiteManuellBool
    {
      get { return this.IstBreiteManuell == null ? (bool?)null : this.IstBreiteManuell == -1; }
      set { if (value == null) this.IstBreiteManuell = null; else if (value.Value) this.IstBreiteManuell = -1; else IstBreiteManuell = 0; }
    }
    public short? IstBruttogewichtManuell { get; set; }
    [SqlIgnoreProperty]
    public bool? IstBruttogewichtManuellBool
    {
      get { return this.IstBruttogewichtManuell == null ? (bool?)null : this.IstBruttogewichtManuell == -1; }
      set { if (value == null) this.IstBruttogewichtManuell = null; else if (value.Value) this.IstBruttogewichtManuell = -1; else IstBruttogewichtManuell = 0; }
    }
    public short? IstNettogewichtManuell { get; set; }
    [SqlIgnoreProperty]
    public bool? IstNettogewichtManuellBool
    {
      get { return this.IstNettogewichtManuell == null ? (bool?)null : this.IstNettogewichtManuell == -1; }
      set { if (value == null) this.IstNettogewichtManuell = null; else if (value.Value) this.IstNettogewichtManuell = -1; else IstNettogewichtManuell = 0; }
    }
    public short? IstTaragewichtManuell { get; set; }
    [SqlIgnoreProperty]
    public bool? IstTaragewichtManuellBool
    {
      get { return this.IstTaragewichtManuell == null ? (bool?)null : this.IstTaragewichtManuell == -1; }
      set { if (value == null) this.IstTaragewichtManuell = null; else if (value.Value) this.IstTaragewichtManuell = -1; else IstTaragewichtManuell = 0; }
    }
    public string VersandeinheitFormatiert { get; set; }
    public string PalIDFormatiert { get; set; }
    public string VaterVersandeinheitFormatiert { get; set; }
    public decimal? BruttoGewichtDelta { get; set; }
    public string HergestelltVonBenutzer { get; set; }
    public int LfdNummerInAbfBeleg { get; set; }
    public string Packfach { get; set; }
    public int? FreigabeStatus { get; set; }
    /// <summary>
    /// Starts as an empty list because IsSimplePalette, IsMischPalette, Clone, DropZeroPositions
    /// and SyncBestand call Count, Exists, Where or Select on it without a null check.
    /// </summary>
    [SqlIgnoreProperty]
    public List<PalettenPosItem> Positionen { get; set; } = new List<PalettenPosItem>();
    /// <summary>
    /// Copied element by element in both Clone and DropZeroPositions; unlike positions, it is never
    /// filtered.
    /// </summary>
    [SqlIgnoreProperty]
    public List<PalettenLadungstraegerItem> Ladungstraegern { get; set; } = new List<PalettenLadungstraegerItem>();
    /// <summary>
    /// The child links that every recursive method here follows. It starts empty, so a new pallet
    /// is a leaf.
    /// </summary>
    [SqlIgnoreProperty]
    public List<PalettenItem> ChildPaletten { get; set; } = new List<PalettenItem>();
  }
}
