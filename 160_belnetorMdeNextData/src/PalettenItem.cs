/*
 * Entity for one pallet row, identified by the composite key Mandant, Versandeinheit and
 * Belegjahr. The class also holds an in-memory tree of child pallets, positions and load carriers.
 * Many columns are Int16 flags where -1 means true and 0 means false, and each has a bool wrapper
 * marked SqlIgnoreProperty that converts to and from that encoding. The recursive methods search
 * the tree by key, deep-copy it, and build a copy without zero-quantity positions. That copy then
 * runs SyncBestand, which clears the in-stock flag on pallets left with nothing in them.
 */
using belnetor.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction("abaPaletten", "abaPalette")]
    public class PalettenItem : UserDefinedFieldEntityBase
    {

        /// <summary>
        /// Returns the same string as the second argument of the table attribute above.
        /// </summary>
        public override string UserDefinedFieldsClassName => "abaPalette";

        /// <summary>
        /// Mandant, Versandeinheit and Belegjahr carry Key together, so a row is identified only by
        /// all three values.
        /// </summary>
        [Key]
        public Int16 Mandant { get; set; }

        [Key]
        public Int64 Versandeinheit { get; set; }

        [Key]
        public Int16 Belegjahr { get; set; }

        /// <summary>
        /// Built by GetCollectionKey, so it is always the same string as PalKey. For example,
        /// Versandeinheit 1234 and Belegjahr 7 give "1234:7".
        /// </summary>
        [SqlIgnoreProperty]
        public string CollectionKey => GetCollectionKey(Versandeinheit, Belegjahr);

        public Int32 PalID { get; set; }

        public DateTime? Herstellungsdatum { get; set; }

        public string HergestelltVon { get; set; }

        public Int16? IstFreigegeben { get; set; }
        /// <summary>
        /// Three-state mapping: a null column reads as null and -1 reads as true. Any other value,
        /// including 1, reads as false. Writing null, true or false stores null, -1 or 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? IstFreigegebenBool { get => IstFreigegeben != null ? ((Int32)IstFreigegeben) == -1 : null as bool?;
            set { if (value == null) this.IstFreigegeben = null as Int16?; else if (value == true) this.IstFreigegeben = -1; else this.IstFreigegeben = 0; } }

        public DateTime? Freigabedatum { get; set; }

        public string FreigegebenVon { get; set; }

        public Int32? ProdAuftragNr { get; set; }

        public string MaschinenNr { get; set; }

        public Int32? ZielLagerplatzID { get; set; }

        public Int32? SchichtID { get; set; }

        public Int16? Schichtart { get; set; }

        public Int16? Schichtnummer { get; set; }

        public Decimal? Nettogewicht { get; set; }

        public Decimal? Bruttogewicht { get; set; }

        public Decimal? Taragewicht { get; set; }

        public DateTime? GedrucktDatum { get; set; }

        public DateTime? GescanntDatum { get; set; }

        public string Transporteinheit { get; set; }

        public Int16? Sperrgrund { get; set; }

        public Int16 IstAnbruchPalette { get; set; }

        /// <summary>
        /// Non-nullable variant of the flag pattern: only -1 reads as true, and the setter writes
        /// only -1 or 0. The same holds for every other non-nullable Bool wrapper in this class.
        /// </summary>
        [SqlIgnorePropertyAttribute]
        public bool IstAnbruchPaletteBool { get => IstAnbruchPalette == -1; set { if (value) IstAnbruchPalette = -1; else IstAnbruchPalette = 0; } }

        public Int16 IstScanVerarbeitet { get; set; }
        [SqlIgnorePropertyAttribute]
        public bool IstScanVerarbeitetBool { get => IstScanVerarbeitet == -1; set { if (value) IstScanVerarbeitet = -1; else IstScanVerarbeitet = 0; } }

        public Int16 IstGeloescht { get; set; }
        [SqlIgnoreProperty]
        public bool IstGeloeschtBool { get => IstGeloescht == -1; set { if (value) IstGeloescht = -1; else IstGeloescht = 0; } }

        /// <summary>
        /// Read and cleared by SyncBestand; DropZeroPositions can therefore change it on the copies
        /// it returns.
        /// </summary>
        public Int16 IstInBestand { get; set; }
        [SqlIgnoreProperty]
        public bool IstInBestandBool { get => IstInBestand == -1; set { if (value) IstInBestand = -1; else IstInBestand = 0; } }

        public Int32? LagerplatzID { get; set; }

        public Int32? LetzteInventurBelegID { get; set; }

        public string Langtext { get; set; }

        public string StatusBearbeiter { get; set; }

        public DateTime? StatusDatum { get; set; }

        public Int16 Aktiv { get; set; }
        [SqlIgnoreProperty]
        public bool AktivBool { get => Aktiv == -1; set { if (value) Aktiv = -1; else Aktiv = 0; } }

        public Guid GUID { get; set; }

        public Int32? LfdNummerInFA { get; set; }

        public Int16 IstMDERequest { get; set; }
        [SqlIgnoreProperty]
        public bool IstMDERequestBool { get => IstMDERequest == -1; set { if (value) IstMDERequest = -1; else IstMDERequest = 0; } }

        public string Bestellnummer { get; set; }

        public Int32? AktuelleInventurBelegID { get; set; }

        public Int16 IstVerarbeitet2Fertigmeldung { get; set; }
        [SqlIgnoreProperty]
        public bool IstVerarbeitet2FertigmeldungBool { get => IstVerarbeitet2Fertigmeldung == -1; set { if (value) IstVerarbeitet2Fertigmeldung = -1; else IstVerarbeitet2Fertigmeldung = 0; } }

        public Int32? PalettenEtikettenJob { get; set; }

        public Int32? VorIdEk { get; set; }

        public Int32? VorIdVk { get; set; }

        public string Kunde { get; set; }

        public string KundeMatchcode { get; set; }

        public string KundeName1 { get; set; }

        public string KundeName2 { get; set; }

        public Int32? KundeAdressNr { get; set; }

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

        public Int32? LieferantAdressNr { get; set; }

        public string LieferantAnrede { get; set; }

        public string LieferantZusatz { get; set; }

        public string LieferantStrasse { get; set; }

        public string LieferantLand { get; set; }

        public string LieferantPLZ { get; set; }

        public string LieferantOrt { get; set; }

        public string LieferantILN { get; set; }

        public Int16? IstManuellGescannt { get; set; }
        /// <summary>
        /// Same three-state null/-1/0 mapping as IstFreigegebenBool.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? IstManuellGescanntBool { get => IstManuellGescannt != null ? ((Int32)IstManuellGescannt) == -1 : null as bool?;
            set { if (value == null) IstManuellGescannt = null as Int16?; else if (value == true) IstManuellGescannt = -1; else IstManuellGescannt = 0; } }

        public Int16 IstScanVerarbeitetFehler { get; set; }
        [SqlIgnoreProperty]
        public bool IstScanVerarbeitetFehlerBool { get => IstScanVerarbeitetFehler == -1; set { if (value) IstScanVerarbeitetFehler = -1; else IstScanVerarbeitetFehler = 0; } }

        public string ScanVerarbeitetMeldung { get; set; }

        public Int16 IstVerarbeitet2FertigmeldungFehler { get; set; }
        [SqlIgnoreProperty]
        public bool IstVerarbeitet2FertigmeldungFehlerBool { get => IstVerarbeitet2FertigmeldungFehler == -1; set { if (value) IstVerarbeitet2FertigmeldungFehler = -1; else IstVerarbeitet2FertigmeldungFehler = 0; } }

        public string Verarbeitet2FertigmeldungMeldung { get; set; }

        public string RFID { get; set; }

        public DateTime? RFIDGeprueftDatum { get; set; }

        public Int64? VaterVersandeinheit { get; set; }

        public Int16? VaterBelegjahr { get; set; }

        public Int32? BelIDEK { get; set; }

        public String BelegnummerEK { get; set; }

        public Int32? BelIDVK { get; set; }

        public String BelegnummerVK { get; set; }

        public Decimal? Hoehe { get; set; }

        public Int32? BewegungsId { get; set; }

        public Int32? PpsVkVerursacherBelPosID { get; set; }

        public Int16? VaterPosIndex { get; set; }

        public Int32? AnzahlLagen { get; set; }

        public Int32? AnzahlIEKartonProLage { get; set; }

        public Decimal? Laenge { get; set; }

        public Decimal? Breite { get; set; }

        /// <summary>
        /// This and the following Ist…Manuell flags all use the nullable three-state mapping, so a
        /// null column stays distinguishable from false.
        /// </summary>
        public Int16? IstAnzahlLagenManuell { get; set; }
        [SqlIgnoreProperty]
        public bool? IstAnzahlLagenManuellBool { get => IstAnzahlLagenManuell != null ? ((Int32)IstAnzahlLagenManuell) == -1 : null as bool?;
            set { if (value == null) this.IstAnzahlLagenManuell = null as Int16?; else if (value == true) this.IstAnzahlLagenManuell = -1; else this.IstAnzahlLagenManuell = 0; } }

        public Int16? IstAnzahlIEKartonProLageManuell { get; set; }
        [SqlIgnoreProperty]
        public bool? IstAnzahlIEKartonProLageManuellBool { get => IstAnzahlIEKartonProLageManuell != null ? ((Int32)IstAnzahlIEKartonProLageManuell) == -1 : null as bool?;
            set { if (value == null) this.IstAnzahlIEKartonProLageManuell = null as Int16?; else if (value == true) this.IstAnzahlIEKartonProLageManuell = -1; else this.IstAnzahlIEKartonProLageManuell = 0; } }

        public Int16? IstHoeheManuell { get; set; }
        [SqlIgnoreProperty]
        public bool? IstHoeheManuellBool { get => IstHoeheManuell != null ? ((Int32)IstHoeheManuell) == -1 : null as bool?;
            set { if (value == null) this.IstHoeheManuell = null as Int16?; else if (value == true) this.IstHoeheManuell = -1; else this.IstHoeheManuell = 0; } }

        public Int16? IstLaengeManuell { get; set; }
        [SqlIgnoreProperty]
        public bool? IstLaengeManuellBool { get => IstLaengeManuell != null ? ((Int32)IstLaengeManuell) == -1 : null as bool?;
            set { if (value == null) this.IstLaengeManuell = null as Int16?; else if (value == true) this.IstLaengeManuell = -1; else this.IstLaengeManuell = 0; } }

        public Int16? IstBreiteManuell { get; set; }
        [SqlIgnoreProperty]
        public bool? IstBreiteManuellBool { get => IstBreiteManuell != null ? ((Int32)IstBreiteManuell) == -1 : null as bool?;
            set { if (value == null) this.IstBreiteManuell = null as Int16?; else if (value == true) this.IstBreiteManuell = -1; else this.IstBreiteManuell = 0; } }

        public Int16? IstBruttogewichtManuell { get; set; }
        [SqlIgnoreProperty]
        public bool? IstBruttogewichtManuellBool { get => IstBruttogewichtManuell != null ? ((Int32)IstBruttogewichtManuell) == -1 : null as bool?;
            set { if (value == null) this.IstBruttogewichtManuell = null as Int16?; else if (value == true) this.IstBruttogewichtManuell = -1; else this.IstBruttogewichtManuell = 0; } }

        public Int16? IstNettogewichtManuell { get; set; }
        [SqlIgnoreProperty]
        public bool? IstNettogewichtManuellBool { get => IstNettogewichtManuell != null ? ((Int32)IstNettogewichtManuell) == -1 : null as bool?;
            set { if (value == null) this.IstNettogewichtManuell = null as Int16?; else if (value == true) this.IstNettogewichtManuell = -1; else this.IstNettogewichtManuell = 0; } }

        public Int16? IstTaragewichtManuell { get; set; }
        [SqlIgnoreProperty]
        public bool? IstTaragewichtManuellBool { get => IstTaragewichtManuell != null ? ((Int32)IstTaragewichtManuell) == -1 : null as bool?;
            set { if (value == null) this.IstTaragewichtManuell = null as Int16?; else if (value == true) this.IstTaragewichtManuell = -1; else this.IstTaragewichtManuell = 0; } }

        public string VersandeinheitFormatiert { get; set; }

        public string PalIDFormatiert { get; set; }

        public string VaterVersandeinheitFormatiert { get; set; }

        public Decimal? BruttoGewichtDelta { get; set; }

        public string HergestelltVonBenutzer { get; set; }

        public Int32 LfdNummerInAbfBeleg { get; set; }

        public String Packfach { get; set; }

        public Int32? FreigabeStatus { get; set; }

        /// <summary>
        /// Not serialized to JSON and not copied deeply by Clone or DropZeroPositions.
        /// MemberwiseClone keeps the same reference, so a copy still points at the original parent
        /// object.
        /// </summary>
        [SqlIgnoreProperty]
        [JsonIgnore]
        public PalettenItem VaterPalette { get; set; }

        /// <summary>
        /// The lists start empty so the recursive methods can enumerate them without null checks.
        /// Assigning null through these public setters would make Clone, the key search and the
        /// Bestand methods throw.
        /// </summary>
        [SqlIgnoreProperty]
        public List<PalettenPosItem> Positionen { get; set; } = new List<PalettenPosItem>();

        [SqlIgnoreProperty]
        public List<PalettenLadungstraegerItem> Ladungstraegern { get; set; } = new List<PalettenLadungstraegerItem>();

        [SqlIgnoreProperty]
        public List<PalettenItem> ChildPaletten { get; set; } = new List<PalettenItem>();

        /// <summary>
        /// Shared by reference between an item and its clones, like VaterPalette.
        /// </summary>
        [SqlIgnoreProperty]
        public LagerplaetzeItem LagerPlatz { get; set; }

        /// <summary>
        /// True only with no child pallets and exactly one position. A pallet with no positions and
        /// no children is neither simple nor mixed.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IsSimplePalette => !ChildPaletten.Any() && Positionen.Count() == 1;

        /// <summary>
        /// Counts only this pallet's own positions and ignores children. A pallet with one position
        /// plus child pallets is neither simple nor mixed.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IsMischPalette => Positionen.Count() > 1;

        [SqlIgnoreProperty]
        public string PalKey => $"{Versandeinheit}:{Belegjahr}";

        /// <summary>
        /// Returns the same "Versandeinheit:Belegjahr" string that GetPalette compares against.
        /// </summary>
        [SqlIgnoreProperty]
        public string VersandeinheitDisplay => PalKey;

        /// <summary>
        /// Depth-first search that checks this pallet before its children, in list order, and
        /// returns the first pallet whose PalKey equals the argument exactly. It returns null when
        /// no pallet in the subtree matches. Recursion depth equals the depth of the child tree.
        /// </summary>
        public PalettenItem GetPalette(string versandeinheitDisplay)
        {
            if (this.PalKey == versandeinheitDisplay)
                return this;
            foreach (var item in this.ChildPaletten)
            {
                var result = item.GetPalette(versandeinheitDisplay);
                if (result != null)
                    return result;
            }
            return null;
        }

        /// <summary>
        /// Static form of the PalKey format, so a lookup key can be built from the two values
        /// without an instance.
        /// </summary>
        public static string GetCollectionKey(long versandeinheit, Int16 belegjahr)
        {
            return $"{versandeinheit}:{belegjahr}";
        }

        /// <summary>
        /// Deep copy of the pallet tree. MemberwiseClone copies every scalar value. The three lists
        /// are then replaced with new lists of cloned elements, recursively for child pallets.
        /// Without that step the copy would share and mutate the original's lists.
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
        /// True if this pallet or any descendant has a position with MengeBasis above zero.
        /// Negative quantities count like zero, and the search stops at the first match.
        /// </summary>
        public bool ContainsNonZeroPositionen()
        {
            if (this.Positionen.Any(a => a.MengeBasis > 0))
                return true;
            if (ChildPaletten.Any(a => a.ContainsNonZeroPositionen()))
                return true;
            return false;
        }

        /// <summary>
        /// Returns a filtered deep copy and leaves the original's lists untouched. Each child is
        /// filtered first, then kept only if its filtered subtree still has a positive quantity
        /// somewhere. Own positions with MengeBasis of zero or less are dropped and the rest are
        /// cloned, while every load carrier is cloned.
        /// </summary>
        public PalettenItem DropZeroPositions()
        {
            var result = (PalettenItem)this.MemberwiseClone();
            result.ChildPaletten = new List<PalettenItem>();
            foreach (var childPalette in this.ChildPaletten)
            {
                var childResult = childPalette.DropZeroPositions();
                // Checking the filtered child rather than the original removes whole branches
                // whose quantities are all zero or negative.
                if (childResult.ContainsNonZeroPositionen())
                {
                    result.ChildPaletten.Add(childResult);
                }
            }
            result.Positionen = new List<PalettenPosItem>();
            foreach (var position in this.Positionen.Where(a => a.MengeBasis > 0))
            {
                result.Positionen.Add(position.Clone());
            }

            result.Ladungstraegern = new List<PalettenLadungstraegerItem>();
            result.Ladungstraegern.AddRange(Ladungstraegern.Select(a => a.Clone()));

            // Runs after filtering because dropping positions can leave this pallet empty. Each
            // child's own DropZeroPositions call has already synced that child.
            result.SyncBestand();
            return result;
        }

        /// <summary>
        /// Clears IstInBestand on a pallet that is in stock, has no position with MengeBasis above
        /// zero, and has no child still in stock after the children are synced. Example: an
        /// in-stock parent with no positions and two in-stock children without positions or
        /// grandchildren. Both children drop to 0, then the parent drops to 0. If one child had a
        /// positive position, that child and the parent would stay in stock.
        /// </summary>
        public void SyncBestand()
        {
            // A pallet not in stock returns here, so its children are not synced either.
            if (!this.IstInBestandBool)
                return;
            // A pallet with positive quantity of its own keeps its flag and skips its children
            // entirely.
            if (Positionen.Any(p => p.MengeBasis > 0))
                return;

            // Children are synced before the check below so their updated flags decide whether
            // this pallet stays in stock.
            foreach (var item in this.ChildPaletten)
            {
                item.SyncBestand();
            }

            // With no child pallets at all, Any is false and the flag is cleared.
            if (!this.ChildPaletten.Any(p => p.IstInBestandBool))
            {
                this.IstInBestand = 0;
            }
        }

    }
}
