/*
 * Holds one position of a document as a database row (the persisted columns sit in the DBFields
 * region) plus many unpersisted runtime properties marked SqlIgnoreProperty. SetArtikel or
 * AddPalettePosition fills article, unit and conversion data and creates the first reference;
 * SetMenge then stores the base quantity and hands it to that first reference. ToMengePosition and
 * ToGescanntePositionItems read quantities, charges and serial numbers back out of all references.
 * A linked soll position supplies the remaining quantity and the user-defined fields. UpdateKeys
 * copies the composite key down to the child lists and has to run again whenever a key value
 * changes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction("abaMdeBelegePositionen", "MDE-Belegposition")]
    public class MdeBelegPosition : UserDefinedFieldEntityBase
    {
        [SqlIgnoreProperty]
        public List<GescanntePositionItem> GescanntePositionen
        {
            // Lazily creates the list, so the getter never returns null even after the setter was
            // given null.
            get
            {
                if (_gescanntePositionen == null)
                    _gescanntePositionen = new List<GescanntePositionItem>();

                return _gescanntePositionen;
            }
            set => _gescanntePositionen = value;
        }

        [SqlIgnoreProperty]
        public string AuspraegungText { get; set; }

        [SqlIgnoreProperty]
        [JsonIgnore]
        public MdeBeleg Parent { get; set; }

        [SqlIgnoreProperty]
        public ArtikelItem ArtikelItem { get; set; }
        [SqlIgnoreProperty]
        [JsonIgnore]
        public ArtikelVariantenItem ArtikelVariantItem
        {
            // The variant is looked up in ArtikelItem.Varianten by AuspraegungID and cached; a
            // failed lookup stays uncached and is retried on the next read, but a cached variant
            // is not refreshed when AuspraegungID changes later.
            get
            {
                if (_artikelVariantItem == null)
                {
                    if (ArtikelItem == null) return null;
                    _artikelVariantItem = ArtikelItem.Varianten.FirstOrDefault(a => a.AuspraegungID == AuspraegungID);
                }
                return _artikelVariantItem;
            }
            set => _artikelVariantItem = value;
        }
        /// <summary>
        /// A new calculator is built around this position on every access, so it always sees the
        /// current field values.
        /// </summary>
        [SqlIgnoreProperty]
        [JsonIgnore]
        public MengenCalculator MengenCalculator => new MengenCalculator(this);

        private ArtikelVariantenItem _artikelVariantItem;

        [SqlIgnoreProperty]
        [JsonIgnore]
        public PalettenPosItem PalettenPosItem
        {
            // Only the first pallet of the first reference is considered; null when there is no
            // reference or that reference has no pallets.
            get
            {
                if (!Referenzen.Any()) return null;
                var refzPalette = Referenzen.First().Paletten.FirstOrDefault();
                return refzPalette?.PalettePosItem;
            }
        }

        [SqlIgnoreProperty]
        [JsonIgnore]
        public PalettenItem PaletteItem
        {
            // Same lookup as PalettenPosItem: first reference, first pallet, or null.
            get
            {
                if (!Referenzen.Any()) return null;
                var refzPalette = Referenzen.First().Paletten.FirstOrDefault();
                return refzPalette?.PaletteItem;
            }
        }

        [SqlIgnoreProperty]
        public string KurzbezeichnungLagerplatz { get; set; }
        [SqlIgnoreProperty]
        public string KurzbezeichnungHerkunftsLPKennung { get; set; }

        [SqlIgnoreProperty]
        public LagerplaetzeItem Lagerplatz { get; set; }
        /// <summary>
        /// Only SetHerkunftLagerplatz writes this, keeping it in step with HerkunftsLPKennung and
        /// its short name.
        /// </summary>
        [SqlIgnoreProperty]
        public LagerplaetzeItem HerkunftLagerplatz { get; private set; }

        [SqlIgnoreProperty]
        [JsonIgnore]
        public MdeBelegPosition SollBelegPosition
        {
            get => _sollBelegPosition;
            // Assigning a soll position replaces this position's user-defined fields with a clone
            // of the soll position's; assigning null keeps the current fields.
            set
            {
                _sollBelegPosition = value;

                if (_sollBelegPosition != null)
                {
                    UserDefinedFields = _sollBelegPosition.UserDefinedFields.Clone();
                }
            }
        }

        [SqlIgnoreProperty]
        public FaBelegPositionItem FaBelegPosition { get; set; }
        /// <summary>
        /// A null RestMenge counts as 0 here, so a position without a parent or without a soll
        /// source reads as fulfilled, while Overfilled is false for null.
        /// </summary>
        [SqlIgnoreProperty]
        public bool FullfilledOwnPosition => RestMenge.GetValueOrDefault() <= 0;
        /// <summary>
        /// A position locked by another user also counts as fulfilled.
        /// </summary>
        [SqlIgnoreProperty]
        public bool Fullfilled => FullfilledOwnPosition || IsLockedByAnotherUser;
        [SqlIgnoreProperty]
        public bool Overfilled => RestMenge < 0;

        [SqlIgnoreProperty]
        public decimal? MengeVerarbeitetLoaded { get; set; }
        
        [SqlIgnoreProperty]
        public decimal? RestMenge
        {
            // Order matters: without a parent the value is null, a linked soll position supplies
            // its own remaining quantity, and only a soll document computes it locally, e.g. Menge
            // 10 minus MengeVerarbeitet 4 gives 6, with nulls taken as 0.
            get
            {
                if (Parent == null) return null;
                if (SollBelegPosition != null) return SollBelegPosition.RestMenge;

                if (Parent.IstSollBelegBool)
                    return Menge.GetValueOrDefault() - MengeVerarbeitet.GetValueOrDefault();

                return null;
            }
        }

        [SqlIgnoreProperty]
        public decimal? MengeBasisSuggested
        {
            get => _mengeBasisSuggested;
            // Setting the suggested base quantity also recomputes MengeSuggested in the position's
            // unit via MengenCalculator, with null base and null MengeArt taken as defaults.
            set
            {
                _mengeBasisSuggested = value;
                MengeSuggested = MengenCalculator.GetMenge(_mengeBasisSuggested.GetValueOrDefault(), MengeArt.GetValueOrDefault());
            }
        }
        [SqlIgnoreProperty]
        public decimal? MengeSuggested { get; set; }
        [SqlIgnoreProperty]
        public MengeVorschlagMode MengeBasisSuggestedMode { get; set; }

        [SqlIgnoreProperty]
        public bool IsLockedByAnotherUser
        {
            // Locked only when SperrStatus is 1 and InBearbeitung is non-blank and differs from
            // the parent's Bearbeiter; with no parent the comparison is against null, so such a
            // lock always counts as foreign.
            get
            {
                if (SperrStatus == 1 && !string.IsNullOrWhiteSpace(InBearbeitung))
                    return InBearbeitung != Parent?.Bearbeiter;
                return false;
            }
        }

        [SqlIgnoreProperty]
        public string InitialUserInput { get; set; }
        [SqlIgnoreProperty]
        [JsonIgnore]
        public int SollPositionRouteIndex { get => _sollPositionRouteIndex; set => _sollPositionRouteIndex = value; }
        private int _sollPositionRouteIndex = 99999;


        /// <summary>
        /// MemberwiseClone copies every field, so Parent, the article items, the soll position,
        /// SubPositionen, Bilder and Parameters stay shared with the original; only user-defined
        /// fields and the two child lists are rebuilt.
        /// </summary>
        public MdeBelegPosition Clone(bool deep = true)
        {
            var clone = (MdeBelegPosition)MemberwiseClone();

            clone.UserDefinedFields = UserDefinedFields.Clone();
            clone.Referenzen = new List<MdeBelegPositionReferenz>();
            clone.Ladungstraeger = new List<MdeBelegPositionLadungstraeger>();

            // A shallow clone comes back with empty reference and carrier lists, not shared ones.
            if (!deep) return clone;

            // The loop reads this instance's lists, which the clone no longer points to, and
            // reparents each copied child to the clone.
            foreach (var lt in Ladungstraeger)
            {
                var ltClone = lt.Clone();
                ltClone.Parent = clone;
                clone.Ladungstraeger.Add(ltClone);
            }

            foreach (var refP in Referenzen)
            {
                var clonedRef = refP.Clone();
                clonedRef.Parent = clone;
                clone.Referenzen.Add(clonedRef);
            }

            return clone;
        }

        /// <summary>
        /// Zeroes the quantities of the position and then of each reference, but leaves charges and
        /// pallet links in the references to their own ResetMenge.
        /// </summary>
        public void ResetMenge()
        {
            Menge = 0;
            MengeBasis = 0;
            foreach (var referenz in Referenzen)
            {
                referenz.ResetMenge();
            }
        }

        public void SetHerkunftLagerplatz(LagerplaetzeItem platz)
        {
            // A null place is ignored and leaves origin place, ID and short name unchanged.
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
    
        /// <summary>
        /// Keeps the first origin: an existing HerkunftLagerplatz is kept, otherwise the current
        /// Lagerplatz becomes the origin, and only then is the new target set. A null target leaves
        /// Lagerplatz as it was.
        /// </summary>
        public void SetZielLagerplatz(LagerplaetzeItem platz)
        {
            SetHerkunftLagerplatz(HerkunftLagerplatz ?? Lagerplatz);
            SetLagerplatz(platz);
        }

        /// <summary>
        /// Rebuilds the position around an article: names, base unit, scan unit and conversion
        /// factor come from a MengenCalculator for the article, and any earlier references are
        /// discarded in favour of one empty reference.
        /// </summary>
        public void SetArtikel(ArtikelItem artItem, ArtikelVariantenItem artVariant, ArtikelMengenart mengenart)
        {
            PosType = MdePositionsType.Artikel;
            ArtikelItem = artItem;
            ArtikelVariantItem = artVariant;

            var mengenCalculator = new MengenCalculator(ArtikelItem);

            AuspraegungID = ArtikelVariantItem.AuspraegungID;
            Artikelnummer = ArtikelItem.Artikelnummer;
            Bezeichnung1 = ArtikelItem.Bezeichnung1;
            Bezeichnung2 = ArtikelItem.Bezeichnung2;
            // A variant text is kept only when the article itself has a Variante value.
            AuspraegungText = !string.IsNullOrWhiteSpace(artItem.Variante) ? ArtikelVariantItem.AuspraegungText : null;

            var mengenItem = mengenCalculator.GetMengenItem(ArtikelMengenart.Basismenge);
            MengeBasiseinheit = mengenItem.Me;
            MengeBasisNKS = mengenItem.Nks;

            var mengenItemScan = mengenCalculator.GetMengenItem(mengenart);
            MengeArt = mengenItemScan.Mengeart;
            MengeUmrechnung = mengenItemScan.Umrechnung;
            // A zero conversion factor is stored as 1, so the stored factor is never 0.
            if (MengeUmrechnung == 0) MengeUmrechnung = 1;
            Mengeneinheit = mengenItemScan.Me;
            MengeNKS = mengenItemScan.Nks;

            Referenzen = new List<MdeBelegPositionReferenz> { new() { Parent = this } };

            Chargenpflicht = artItem.Chargenpflicht;
            Nachweispflicht = artItem.Nachweispflicht;
            MdeErfassungBeginn = DateTime.Now;

            // The article's user-defined fields are copied into this position's fields.
            artItem.UserDefinedFields.CopyTo(UserDefinedFields);
        }

        /// <summary>
        /// An empty position adopts the pallet position's article with the current MengeArt; a
        /// filled one has to match article number and variant, otherwise an ArgumentException is
        /// thrown and nothing is changed.
        /// </summary>
        public void AddPalettePosition(PalettenItem pal, PalettenPosItem palPos, long? fromNve, short? fromBelegjahr)
        {
            if (string.IsNullOrWhiteSpace(Artikelnummer))
            {
                SetArtikel(palPos.ArtikelItem, palPos.ArtikelVariant, MengeArt.GetValueOrDefault());
            }
            else if (Artikelnummer != palPos.Artikelnummer || AuspraegungID != palPos.AuspraegungID)
            {
                throw new ArgumentException("PalPos has different artikelnummer!");
            }

            if (!Referenzen.Any())
                Referenzen.Add(new MdeBelegPositionReferenz { Parent = this });

            // The pallet link is always appended to the first reference, which is created when
            // none exists.
            var referenz = Referenzen.First();

            var refzPal = new MdeBelegPositionReferenzPal
            {
                GescanntMitVersandeinheit = fromNve,
                GescanntMitBelegJahr = fromBelegjahr,
            };

            refzPal.SetPalettePosition(pal, palPos);

            referenz.Paletten.Add(refzPal);

            // The passed pallet position itself is changed: zero or null VK and VP factors become
            // 1 before they are used below.
            if (palPos.MengeVKUmrechnung.GetValueOrDefault() == 0)
                palPos.MengeVKUmrechnung = 1;

            if (palPos.MengeVPUmrechnung.GetValueOrDefault() == 0)
                palPos.MengeVPUmrechnung = 1;

            // Units start as the base unit with factor 1; the checks below replace them for
            // Lagermenge, Verkaufsmenge or Verpackungsmenge, and any other MengeArt keeps the base
            // unit.
            MengeUmrechnung = 1;
            Mengeneinheit = palPos.MengeBasisEinheit;
            MengeNKS = palPos.MengeBasisNKS;
            MengeBasiseinheit = palPos.MengeBasisEinheit;
            MengeBasisNKS = palPos.MengeBasisNKS;

            if (MengeArt == ArtikelMengenart.Lagermenge)
            {
                MengeUmrechnung = palPos.MengeLagerUmrechnung;
                Mengeneinheit = palPos.MengeLagerEinheit;
                MengeNKS = palPos.MengeLagerNKS;

            }

            if (MengeArt == ArtikelMengenart.Verkaufsmenge)
            {
                MengeUmrechnung = palPos.MengeVKUmrechnung;
                Mengeneinheit = palPos.MengeVKEinheit;
                MengeNKS = palPos.MengeVKNKS;

            }

            if (MengeArt == ArtikelMengenart.Verpackungsmenge)
            {
                // The packaging factor is the product of both factors, e.g. VK factor 6 and VP
                // factor 4 give 24; the decimal places stay those of the VK unit.
                MengeUmrechnung = palPos.MengeVKUmrechnung * palPos.MengeVPUmrechnung;
                Mengeneinheit = palPos.MengeVPEinheit;
                MengeNKS = palPos.MengeVKNKS;
            }

            // The pallet's storage place becomes the origin place, unless it is null.
            SetHerkunftLagerplatz(pal.LagerPlatz);
        }

        /// <summary>
        /// Menge is derived from the given base quantity in the position's unit; only the first
        /// reference receives the full MengePosition, and one is created when none exists.
        /// </summary>
        public void SetMenge(MengePosition menge)
        {
            MengeBasis = menge.MengeBasis;
            Menge = MengenCalculator.GetMenge(menge.MengeBasis, MengeArt.GetValueOrDefault());
            if (!Referenzen.Any()) Referenzen.Add(new MdeBelegPositionReferenz { Parent = this });
            Referenzen.First().SetMenge(menge);
        }

        public MengePosition ToMengePosition()
        {
            var menge = new MengePosition { LagerPlatzId = LagerPlatzID };
            // All references are merged into one MengePosition carrying this position's storage
            // place ID.
            foreach (var referenz in Referenzen)
            {
                menge.Merge(referenz.ToMengePosition());
            }

            // Without a positive base quantity the larger of the charge total and the serial count
            // is used, e.g. charges 3 and 2 against 7 serial numbers give 7.
            if (menge.MengeBasis <= 0)
            {
                var chargenSum = menge.Chargen.Values.Sum(a => a.Menge);
                var snCount = menge.SerienNrn.Count();
                menge.MengeBasis = chargenSum >= snCount ? chargenSum : snCount;
            }

            return menge;
        }

        /// <summary>
        /// One template item carries the shared data; it is then split per charge or serial number,
        /// or returned alone.
        /// </summary>
        public List<GescanntePositionItem> ToGescanntePositionItems()
        {
            var gescannte = new List<GescanntePositionItem>();
            // Without a soll position the soll keys are an empty string and zeros; without a
            // pallet position Versandeinheit and Belegjahr are 0 and StID is null.
            var gescannt = new GescanntePositionItem
            {
                Artikelnummer = Artikelnummer,
                AuspraegungId = AuspraegungID,
                MengeBasis = MengeBasis.GetValueOrDefault(),
                LagerPlatzId = LagerPlatzID,
                SollBelegMachineId = SollBelegPosition == null ? "" : SollBelegPosition.MachineID,
                SollBelegMdeBelId = SollBelegPosition == null ? 0 : SollBelegPosition.MdeBelID,
                SollBelegMdeBelPosId = SollBelegPosition == null ? 0 : SollBelegPosition.MdeBelPosID,
                Versandeinheit = PalettenPosItem == null ? 0 : PalettenPosItem.Versandeinheit,
                Belegjahr = PalettenPosItem == null ? (short)0 : PalettenPosItem.Belegjahr,
                StID = PalettenPosItem?.StID
            };

            // Document keys and recipient are filled only when a parent exists; otherwise they
            // keep the item's defaults.
            if (Parent != null)
            {
                gescannt.Mandant = Parent.Mandant;
                gescannt.MachineID = Parent.MachineID;
                gescannt.MdeBelID = Parent.MdeBelID;
                gescannt.MdeBelPosID = MdeBelPosID;
                gescannt.Empfaenger = Parent.Empfaenger;
            }

            var allSeriennrns = Referenzen.SelectMany(a => a.Serien);
            // Charges with zero or null quantity are dropped here.
            var allChargennrns = Referenzen.SelectMany(a => a.Chargen.Where(c => c.Menge > 0));

            // Charges take precedence over serial numbers: with charges A 5, B 0 and C 2 two items
            // result, with base 5 and 2, and serial numbers are then ignored.
            if (allChargennrns.Any())
            {
                foreach (var charge in allChargennrns)
                {
                    var clone = gescannt.Clone();
                    clone.Charge = charge.Charge;
                    clone.MengeBasis = charge.Menge.GetValueOrDefault();
                    gescannte.Add(clone);
                }
            }
            else if (allSeriennrns.Any())
            {
                // Each serial number becomes its own item with base quantity 1.
                foreach (var seriennr in allSeriennrns)
                {
                    var clone = gescannt.Clone();
                    clone.Seriennummer = seriennr.Seriennummer;
                    clone.MengeBasis = 1;
                    gescannte.Add(clone);
                }

            }
            else
            {
                gescannte.Add(gescannt);
            }

            return gescannte;
        }

        /// <summary>
        /// Copies the five key values of this position into every carrier and reference, and lets
        /// each reference pass them further down.
        /// </summary>
        internal void UpdateKeys()
        {
            foreach (var lt in Ladungstraeger)
            {
                lt.Mandant = Mandant;
                lt.MdeBelID = MdeBelID;
                lt.MachineID = MachineID;
                lt.MdeBelPosID = MdeBelPosID;
                lt.SessionID = SessionID;
            }

            foreach (var referenz in Referenzen)
            {
                referenz.Mandant = Mandant;
                referenz.MdeBelID = MdeBelID;
                referenz.MachineID = MachineID;
                referenz.MdeBelPosID = MdeBelPosID;
                referenz.SessionID = SessionID;
                referenz.UpdateKeys();
            }
        }

        public override string UserDefinedFieldsClassName => "MDE-Belegposition";

        #region DBFields

        /// <summary>
        /// Mandant, MachineID, SessionID, MdeBelID and MdeBelPosID together form the key of the
        /// row.
        /// </summary>
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string MachineID { get; set; } = "";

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
        public int? SollbelegBelPosId { get; set; }
        public MdePositionsType PosType { get; set; }
        public int? FarbeID { get; set; }
        public short IstEinzelpreisManuell { get; set; }
        
        [SqlIgnoreProperty]
        public bool IstEinzelpreisManuellBool
        {
            // Only -1 reads as true, so a stored 1 reads as false; the setter writes only -1 or 0.
            get => IstEinzelpreisManuell == -1;
            set
            {
                if (value) IstEinzelpreisManuell = -1;
                else IstEinzelpreisManuell = 0;
            }
        }

        public short? StuecklistenTyp { get; set; }
        public int? MdeBelPosStID { get; set; }
        public decimal? MengeFaktor { get; set; }
        public short? IstErsatzartikel { get; set; }
        
        [SqlIgnoreProperty]
        public bool? IstErsatzartikelBool
        {
            // Three-state mapping: null stays null, -1 is true and any other value is false.
            get => IstErsatzartikel is null ? null : IstErsatzartikel == -1;
            set
            {
                if (value == null) IstErsatzartikel = null;
                else if (value ?? false) IstErsatzartikel = -1;
                else IstErsatzartikel = 0;
            }
        }

        public int? PalettenEtikettAnzahl { get; set; }
        public short? MitUebernameInArtikelstamm { get; set; }
        
        /// <summary>
        /// Uses the same three-state -1/0/null mapping as IstErsatzartikelBool.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? MitUebernameInArtikelstammBool
        {
            get => MitUebernameInArtikelstamm is null ? null : MitUebernameInArtikelstamm == -1;
            set
            {
                if (value is null) MitUebernameInArtikelstamm = null;
                else if (value ?? false) MitUebernameInArtikelstamm = -1;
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
        public string BearbeitetVon { get; set; }
        public string FarbeIdHex { get; set; }

        /// <summary>
        /// A call with no arguments binds to this overload rather than Clone(true), and returns a
        /// pure memberwise copy that shares all lists with the original.
        /// </summary>
        public MdeBelegPosition Clone()
        {
            return (MdeBelegPosition)MemberwiseClone();
        }

        public string ScanValue { get; set; }

        #endregion DBFields

        [SqlIgnoreProperty]
        public List<MdeBelegPosition> SubPositionen { get; set; } = new List<MdeBelegPosition>();

        [SqlIgnoreProperty]
        public List<MdeBelegPositionReferenz> Referenzen { get; set; } = new List<MdeBelegPositionReferenz>();

        [SqlIgnoreProperty]
        public List<MdeBelegPositionLadungstraeger> Ladungstraeger { get; set; } = new List<MdeBelegPositionLadungstraeger>();

        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();

        [SqlIgnoreProperty]
        public List<MdeBelegeBilderItem> Bilder { get; set; } = new List<MdeBelegeBilderItem>();

        /// <summary>
        /// Holds one suggested base quantity per suggestion mode, with one of them chosen as the
        /// current suggestion.
        /// </summary>
        public class MengeSuggestion : Dictionary<MengeVorschlagMode, decimal?>
        {
            /// <summary>
            /// Hides the dictionary's Add so that a duplicate mode overwrites its value instead of
            /// throwing.
            /// </summary>
            public new void Add(MengeVorschlagMode key, decimal? value)
            {
                if (ContainsKey(key))
                {
                    this[key] = value;
                }
                else
                {
                    base.Add(key, value);
                }
            }

            /// <summary>
            /// The current base quantity is copied when this is called; a later Add for the same
            /// mode does not update it.
            /// </summary>
            public void SetCurrentSuggestion(MengeVorschlagMode mode)
            {
                CurrentSuggestionMengeMode = mode;
                CurrentSuggestionMengeBasis = GetSuggestion(mode);
            }

            public MengeVorschlagMode CurrentSuggestionMengeMode { get; private set; }
            public decimal? CurrentSuggestionMengeBasis { get; private set; }

            /// <summary>
            /// A missing current suggestion or a null MengeArt is passed to the calculator as its
            /// default value.
            /// </summary>
            public decimal? CurrentSuggestionMenge(MengenCalculator mengenCalculator, ArtikelMengenart? mengeArt)
            {
                return mengenCalculator.GetMenge(CurrentSuggestionMengeBasis.GetValueOrDefault(), mengeArt.GetValueOrDefault());
            }

            /// <summary>
            /// Null values are skipped, and an empty dictionary gives null instead of throwing.
            /// </summary>
            public decimal? Max()
            {
                return Values.Max(a => a);
            }

            /// <summary>
            /// An unknown mode gives null rather than an exception.
            /// </summary>
            public decimal? GetSuggestion(MengeVorschlagMode source)
            {
                if (ContainsKey(source)) return this[source];
                return null;
            }
        }


        private List<GescanntePositionItem> _gescanntePositionen;
        private MdeBelegPosition _sollBelegPosition;
        private decimal? _mengeBasisSuggested;

    }
}
