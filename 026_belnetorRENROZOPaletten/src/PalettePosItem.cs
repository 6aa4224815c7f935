/*
 * Models one position on a shipping palette, keyed by Versandeinheit, Belegjahr and StID. It holds
 * article data, quantities in several units, weights, the pack layout, charges, serial numbers and
 * nested sub-positions. New quantities come in through SetMenge, AddMenge and SubstractMenge,
 * which reset the position, store a new base quantity with its charges and serial numbers, then
 * call the parent palette's Calculate and AurPalCalc.Calculate. Calculate derives every unit
 * quantity from MengeBasis through a freshly built PalMengenCalculator, falls back to the base
 * unit when a conversion does not give back the same base quantity, and then derives weights and
 * the pack layout. The unit names, factors and decimals must be filled through SetArtikel or
 * SetMengenInfo before Calculate runs, because every conversion reads them.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using System;
using System.Collections.Generic;

namespace belnetor.RENROZO.Paletten
{


    /// <summary>
    /// Most data properties have internal setters, so outside this assembly they change only
    /// through the Set, Add, Substract, Clone and Calculate methods. Bezeichnung1/2, the unit name
    /// properties, Langtext, the status fields and the Ziel IDs stay publicly writable.
    /// </summary>
    public class PalettePosItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "abaPalettePos";

        public short Mandant { get; internal set; }

        public long Versandeinheit { get; internal set; }

        public short Belegjahr { get; internal set; }

        public int StID { get; internal set; }

        /// <summary>
        /// UpdateKeys on the parent position writes the parent's StID here, so a sub-position
        /// points at the position it hangs under.
        /// </summary>
        public int? ReferenzStID { get; internal set; }

        public short? StuecklistenTyp { get; internal set; }

        public bool StuecklistenAndruck { get; internal set; }

        public string Artikelnummer { get; internal set; }

        public int? AuspraegungID { get; internal set; }

        public string Bezeichnung1 { get; set; }

        public string Bezeichnung2 { get; set; }
        /// <summary>
        /// Quantity expressed in the unit chosen by MengeArt, recomputed by Calculate from
        /// MengeBasis; it is not an independent input.
        /// </summary>
        public decimal? Menge { get; internal set; }
        /// <summary>
        /// Count in the trade unit chosen by MengeartHandelseinheit, recomputed by Calculate from
        /// MengeBasis.
        /// </summary>
        public decimal? MengeHandelseinheiten { get; internal set; }
        /// <summary>
        /// Starts at the base unit. SetMengeArtHandelseinheit overwrites it, and Calculate resets
        /// it to the base unit when converting back does not reproduce MengeBasis.
        /// </summary>
        public ArtikelMengenart? MengeArt { get; internal set; } = ArtikelMengenart.Basismaßeinheit;
        /// <summary>
        /// Count in the consumer unit, recomputed by Calculate. It falls back to MengeBasis itself
        /// when the consumer conversion does not give back the base quantity.
        /// </summary>
        public decimal? MengeVerbrauchereinheiten { get; internal set; }

        /// <summary>
        /// SetMengeArtHandelseinheit copies MEHandelseinheit here, and Calculate replaces it with
        /// MengeBasisEinheit when it falls back to the base unit, so it tracks MengeArt.
        /// </summary>
        public virtual string Mengeneinheit { get; set; }

        public virtual string MEHandelseinheit { get; set; }

        public virtual string MEVerbrauchereinheit { get; set; }

        public string ReferenzArtikelnummer { get; internal set; }

        public decimal? Nettogewicht { get; internal set; }

        public decimal? Bruttogewicht { get; internal set; }

        public decimal? Taragewicht { get; internal set; }

        public string EANHandelseinheitIndustrie { get; internal set; }

        public string EANHandelseinheit { get; internal set; }

        public string EANVerbrauchereinheit { get; internal set; }

        public int? AnzahlIEKartonProLage { get; internal set; }

        public int? AnzahlLagen { get; internal set; }

        public string Langtext { get; set; }


        /// <summary>
        /// Palstatus Bearbeiter
        /// </summary>
        public string StatusBearbeiter { get; set; }

        /// <summary>
        /// Palstatus Datum
        /// </summary>
        public DateTime? StatusDatum { get; set; }

        public decimal? UrsprungsMenge { get; internal set; }

        public virtual string UrsprungsME { get; set; }

        public long? UrsprungsVersandeinheit { get; internal set; }

        public short? UrsprungsBelegJahr { get; internal set; }

        /// <summary>
        /// The one stored quantity from which Menge, MengeHandelseinheiten,
        /// MengeVerbrauchereinheiten and the weights are derived. A null value is treated as 0
        /// throughout the calculations.
        /// </summary>
        public decimal? MengeBasis { get; internal set; }

        [SqlIgnoreProperty]
        public decimal? MengeBasisOld { get; internal set; }

        public virtual string MengeBasisEinheit { get; set; }

        public short? MengeBasisNKS { get; internal set; }

        public decimal? MengeVKUmrechnung { get; internal set; }

        public virtual string MengeVKEinheit { get; set; }

        public short? MengeVKNKS { get; internal set; }

        public decimal? MengeEKUmrechnung { get; internal set; }

        public virtual string MengeEKEinheit { get; set; }

        public short? MengeEKNKS { get; internal set; }

        public decimal? MengeLagerUmrechnung { get; internal set; }

        public virtual string MengeLagerEinheit { get; set; }

        public short? MengeLagerNKS { get; internal set; }

        public decimal? MengeVPUmrechnung { get; internal set; }

        public virtual string MengeVPEinheit { get; set; }

        public short? MengeVPNKS { get; internal set; }

        /// <summary>
        /// Selects which unit factor and unit name become the trade unit in
        /// SetMengeArtHandelseinheit. MengeHandelseinheitNks and the calculator read it as well.
        /// </summary>
        public ArtikelMengenart? MengeartHandelseinheit { get; internal set; }

        public decimal? MengeHandelseinheitUmrechnung { get; internal set; }

        public decimal? MengeVerbrauchereinheitenJeHandelseinheit { get; internal set; }

        /// <summary>
        /// Held as a short and cast to ArtikelMengenart where it is evaluated. Calculate writes 0
        /// here when it falls back to the base unit for consumer units.
        /// </summary>
        public short? MengeartVerbrauchereinheit { get; internal set; }

        /// <summary>
        /// Set from the configuration in SetMengenInfo and overwritten by Calculate with MengeBasis
        /// divided by MengeVerbrauchereinheiten whenever that count is positive. Example: base 24
        /// and 4 consumer units give 6.
        /// </summary>
        public double? MengeVerbrauchereinheitUmrechnung { get; internal set; }

        public decimal? GewichtBasisNetto { get; internal set; }

        public decimal? GewichtBasisBrutto { get; internal set; }

        public decimal? GewichtLMENetto { get; internal set; }

        public decimal? GewichtLMEBrutto { get; internal set; }

        public decimal? GewichtVKNetto { get; internal set; }

        public decimal? GewichtVKBrutto { get; internal set; }

        public decimal? GewichtVPNetto { get; internal set; }

        public decimal? GewichtVPBrutto { get; internal set; }

        public int? UrsprungsStID { get; internal set; }

        public decimal? LageHoehe { get; internal set; }

        public int? ReferenzBelPosStID { get; internal set; }

        public int? ZielFaBelID { get; set; }

        public int? ZielFaBelPosID { get; set; }

        [SqlIgnoreProperty]
        public Guid GUID { get; internal set; }

        public byte[] Timestamp { get; set; }

        /// <summary>
        /// Must be set before Clone without a palette, AddMenge or ToMengePosition is called, since
        /// those dereference it without a null check.
        /// </summary>
        [SqlIgnoreProperty]
        public PaletteItem ParentPalette { get; set; }

        /// <summary>
        /// Calculates a unique key to identify this pos in a parent collection.
        /// </summary>
        [SqlIgnoreProperty]
        public string CollectionKey
        {
            get
            {
                // The key depends on Versandeinheit being assigned, so positions cannot be keyed
                // before that. Example: Versandeinheit 1001, Belegjahr 5, StID 7 gives "1001:5:7".
                if (Versandeinheit <= 0)
                    throw new InvalidOperationException("Please define Versandeinheit first");
                return $"{Versandeinheit}:{Belegjahr}:{StID}";
            }
        }

        #region NKS

        /// <summary>
        /// Die Nachkommastellen der Mengenart der Handelseinheit
        /// </summary>
        [SqlIgnoreProperty]
        public short MengeHandelseinheitNks
        {
            get
            {
                // Picks the decimals of whichever unit serves as trade unit. A missing decimals
                // value gives 0 here, while a null or unlisted Mengenart gives 4.
                switch (MengeartHandelseinheit)
                {
                    case ArtikelMengenart.Basismaßeinheit:
                        return MengeBasisNKS ?? 0;
                    case ArtikelMengenart.Verkaufsmaßeinheit:
                        return MengeVKNKS ?? 0;
                    case ArtikelMengenart.Vertriebspackungsmaßeinheit:
                        return MengeVPNKS ?? 0;
                    case ArtikelMengenart.Lagermaßeinheit:
                        return MengeLagerNKS ?? 0;
                    default:
                        return 4;
                }
            }
        }

        /// <summary>
        /// Die Nachkommastellen der Mengenart der Verbrauchereinheit
        /// </summary>
        [SqlIgnoreProperty]
        public short MengeVerbrauchereinheitNks
        {
            get
            {
                // Unlike MengeHandelseinheitNks, a missing decimals value falls back to 4, not 0.
                // Every unlisted, null or Nichts value also gives 4.
                switch ((ArtikelMengenart?)MengeartVerbrauchereinheit)
                {
                    case ArtikelMengenart.Basismaßeinheit:
                        return MengeBasisNKS ?? 4;
                    case ArtikelMengenart.Lagermaßeinheit:
                        return MengeLagerNKS ?? 4;
                    case ArtikelMengenart.Verkaufsmaßeinheit:
                        return MengeVKNKS ?? 4;
                    case ArtikelMengenart.Vertriebspackungsmaßeinheit:
                        return MengeVPNKS ?? 4;
                    case ArtikelMengenart.Nichts:
                        return 4;
                    default:
                        return 4;
                }
            }
        }
        #endregion
        [SqlIgnoreProperty]
        public PalMengenCalculator MengenCalculator
        {
            get
            {
                // A new calculator is built on every access from the current unit fields. So when
                // Calculate changes the Mengenart midway, later conversions in the same run
                // already use the new settings.
                return new PalMengenCalculator(
                    MengeBasisEinheit,
                    MengeBasisNKS,
                    MengeLagerEinheit,
                    MengeLagerUmrechnung,
                    MengeLagerNKS,
                    MengeVKEinheit,
                    MengeVKUmrechnung,
                    MengeVKNKS,
                    MengeVPEinheit,
                    MengeVPUmrechnung,
                    MengeVPNKS,
                    MengeartHandelseinheit,
                    MEVerbrauchereinheit,
                    MengeartVerbrauchereinheit,
                    MengeVerbrauchereinheitenJeHandelseinheit,
                    4);
            }
        }

        /// <summary>
        /// Free-form values carried with the position. Clone copies the dictionary, but the stored
        /// values themselves are shared by reference.
        /// </summary>
        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();

        [SqlIgnoreProperty]
        public PalettePosChargeItemCollection Chargen { get; internal set; } = new PalettePosChargeItemCollection();

        [SqlIgnoreProperty]
        public PalettePosSeriennummerItemCollection Seriennummern { get; internal set; } = new PalettePosSeriennummerItemCollection();

        [SqlIgnoreProperty]
        public PalettePosItemCollection SubPositionen { get; internal set; } = new PalettePosItemCollection();

        #region Clone
        /// <summary>
        /// Clones this position and adds it to the parent palette and optionally as child of the parent position.
        /// </summary>
        /// <param name="parentPalette">The new palette CL can be provided to add the cloned position to another palette. Pass NULL to use 
        /// the same palette as this position</param>
        /// <param name="parentPosition">If the parent position is provided, the cloned position will be added to the parent position. Otherwise it will be added to the parent palette.</param>
        /// <param name="deep">Pass TRUE to do a deep clone which will also clone the subpositions of this position. The default is shallow which will not clone subpositions</param>
        /// <returns></returns>
        public PalettePosItem Clone(PaletteItem parentPalette, PalettePosItem parentPosition, bool deep = false)
        {
            // With no target palette, a new palette is made from a shallow clone of this
            // position's own palette with its own cloned LadungstraegerCol. The copy is therefore
            // not added to the original palette, and ParentPalette must be set.
            if (parentPalette == null)
            {
                parentPalette = ParentPalette.Clone(false);
                parentPalette.LadungstraegerCol = ParentPalette.LadungstraegerCol.Clone();
            }
            // MemberwiseClone copies all fields, including keys, and shares reference values such
            // as the Timestamp array. The mutable collections are replaced right after.
            var clone = (PalettePosItem)MemberwiseClone();
            clone.UserDefinedFields = UserDefinedFields.Clone();
            // A new dictionary keeps additions on the clone from showing up in the source's
            // Parameters.
            clone.Parameters = new Dictionary<string, object>(Parameters);

            // Start with empty collections so that a shallow clone carries no charges, serial
            // numbers or children of the source.
            clone.Chargen = new PalettePosChargeItemCollection();
            clone.Seriennummern = new PalettePosSeriennummerItemCollection();
            clone.SubPositionen = new PalettePosItemCollection();

            // A clone under a parent position goes only into that position's SubPositionen, not
            // into the palette's Positionen list.
            if (parentPosition != null)
                parentPosition.SubPositionen.Add(clone);
            else
                parentPalette.Positionen.Add(clone);

            // ParentPalette is set even when the clone sits under a parent position, so
            // palette-level lookups such as ToMengePosition work on it.
            clone.ParentPalette = parentPalette;

            // Deep mode swaps the empty collections for copies of the source's. Sub-positions are
            // cloned against the same target palette, passing the deep flag along.
            if (deep)
            {
                clone.Chargen = this.Chargen.Clone();
                clone.Seriennummern = this.Seriennummern.Clone();
                clone.SubPositionen = this.SubPositionen.Clone(parentPalette, deep);
                return clone;
            }
            else
            {
                return clone;
            }
        }

        /// <summary>
        /// Clones this position and adds it to the parent palette.
        /// </summary>
        /// <param name="parentPalette">The new palette CL can be provided to add the cloned position to another palette. Pass NULL to use 
        /// the same palette as this position</param>
        /// <param name="deep">Pass TRUE to do a deep clone which will also clone the subpositions of this position. The default is shallow which will not clone subpositions</param>
        /// <returns></returns>
        public PalettePosItem Clone(PaletteItem parentPalette, bool deep = false)
        {
            return Clone(parentPalette, null, deep);
        }

        /// <summary>
        /// Clones this position and adds it to the parent palette of this position.
        /// </summary>
        /// <param name="deep">Pass TRUE to do a deep clone which will also clone the subpositions of this position. The default is shallow which will not clone subpositions</param>
        /// <returns></returns>
        public PalettePosItem Clone(bool deep = false)
        {
            return Clone(null, deep);
        }

        #endregion

        public PalPosReferenceItem ToPalPosReference()
        {
            // The reference copies the three key fields plus the current quantity, charges and
            // serial numbers as produced by ToMengePosition.
            var response = new PalPosReferenceItem()
            {
                Versandeinheit = this.Versandeinheit,
                Belegjahr = this.Belegjahr,
                StID = this.StID
            };
            response.SetMenge(ToMengePosition());
            return response;
        }

        internal void SetArtikel(ArtikelItem artikel, ArtikelVariantItem variant)
        {
            // The palette config is derived from the article and variant together, so variant must
            // not be null; AuspraegungID is also read from it.
            var config = artikel.ToPalettenConfig(variant);

            Artikelnummer = artikel.Artikelnummer;
            AuspraegungID = variant.AuspraegungID;
            Bezeichnung1 = artikel.Bezeichnung1;
            Bezeichnung2 = artikel.Bezeichnung2;
            // SetMengenInfo must run before MengeArt is copied, because it sets
            // MengeartHandelseinheit and the unit factors that this position then reads.
            this.SetMengenInfo(config);
            this.SetGewichtStammInfo(config);
            MengeArt = this.MengeartHandelseinheit;
            EANVerbrauchereinheit = config.EANUnterVP;
            EANHandelseinheit = config.EANHandelseinheit;
            EANHandelseinheitIndustrie = config.EANPalette;
            // Layer counts are copied as nullable ints, so a missing config value stays null and
            // CalculatePackschema later treats it as unset.
            AnzahlIEKartonProLage = config.StckLage != null ? (int?)config.StckLage : null;
            AnzahlLagen = config.Lagen != null ? (int?)config.Lagen : null;
            LageHoehe = config.LageHoehe;
            // The article's user-defined fields are copied onto this position after all other
            // assignments.
            artikel.UserDefinedFields.CopyTo(this.UserDefinedFields);
        }

        public void SetMengenInfo(PalettenEtikettenConfig config)
        {
            MengeBasisEinheit = config.MengeBasisEinheit;
            MengeBasisNKS = config.MengeBasisNKS;

            // Lager
            MengeLagerEinheit = config.MengeLagerEinheit;
            MengeLagerNKS = config.MengeLagerNKS;
            MengeLagerUmrechnung = config.MengeLagerUmrechnung;

            //VK
            MengeVKEinheit = config.MengeVKEinheit;
            MengeVKNKS = config.MengeVKNKS;
            MengeVKUmrechnung = config.MengeVKUmrechnung;

            //Vp
            MengeVPEinheit = config.MengeVPEinheit;
            MengeVPNKS = config.MengeVPNKS;
            MengeVPUmrechnung = config.MengeVPUmrechnung;

            // The unit names, factors and decimals above must be set first, because
            // SetMengeArtHandelseinheit reads them to choose the trade unit name and factor. A
            // null Mengenart in the config becomes the enum's default value.
            SetMengeArtHandelseinheit(config.MengeartHandelseinheit.GetValueOrDefault());
            // The consumer-unit setting is stored as given, with its count per trade unit and its
            // unit name.
            SetMengeArtVerbrauchereinheit(config.MengeartVerbrauchereinheit, config.CUinVKME, config.VerbraucherEinheitME);

            // This config value can later be replaced by Calculate, which derives the factor from
            // the quantities whenever the consumer count is positive.
            MengeVerbrauchereinheitUmrechnung = config.UmrechnungVerbrauchereinheit;
        }

        public void SetMengeArtVerbrauchereinheit(short? mengeart, decimal? umrechnung2Handel, string mengeneinheit)
        {
            MengeartVerbrauchereinheit = mengeart;
            MengeVerbrauchereinheitenJeHandelseinheit = umrechnung2Handel;
            MEVerbrauchereinheit = mengeneinheit;
        }

        public void SetMengeArtHandelseinheit(ArtikelMengenart mengeart)
        {
            // Sets both MengeartHandelseinheit and MengeArt, so the displayed quantity unit
            // follows the trade unit. Only the base unit uses the fixed factor 1.
            decimal faktor = 1;
            MengeartHandelseinheit = mengeart;
            MengeArt = mengeart;
            switch (mengeart)
            {
                case ArtikelMengenart.Basismaßeinheit:
                    MengeHandelseinheitUmrechnung = faktor;
                    MEHandelseinheit = MengeBasisEinheit;
                    break;
                case ArtikelMengenart.Verkaufsmaßeinheit:
                    MengeHandelseinheitUmrechnung = MengeVKUmrechnung;
                    MEHandelseinheit = MengeVKEinheit;
                    break;
                case ArtikelMengenart.Lagermaßeinheit:
                    MengeHandelseinheitUmrechnung = MengeLagerUmrechnung;
                    MEHandelseinheit = MengeLagerEinheit;
                    break;
                case ArtikelMengenart.Vertriebspackungsmaßeinheit:
                    // A sales packaging unit is converted through the VK factor times the VP
                    // factor. Example: VK 6 and VP 2 give a trade factor of 12. A null factor
                    // makes the product null.
                    MengeHandelseinheitUmrechnung = MengeVKUmrechnung * MengeVPUmrechnung;
                    MEHandelseinheit = MengeVPEinheit;
                    break;
            }

            // Any Mengenart not listed above leaves the factor and MEHandelseinheit as they were,
            // and Mengeneinheit then takes that earlier name.
            Mengeneinheit = MEHandelseinheit;
        }

        internal void UpdateKeys()
        {
            // Copies this position's key fields onto every charge and serial number, so they stay
            // matched after the position is renumbered or moved.
            foreach (var x in Chargen)
            {
                x.Versandeinheit = Versandeinheit;
                x.Belegjahr = Belegjahr;
                x.StID = StID;
                x.Mandant = Mandant;
            }

            foreach (var x in Seriennummern)
            {
                x.Versandeinheit = Versandeinheit;
                x.Belegjahr = Belegjahr;
                x.StID = StID;
                x.Mandant = Mandant;
            }

            // Children get this StID as their reference and then pass their own keys down
            // recursively, so one call on the top position updates the whole tree.
            foreach (var x in SubPositionen)
            {
                x.ReferenzStID = StID;
                x.UpdateKeys();
            }
        }

        public void SetGewichtStammInfo(PalettenEtikettenConfig config)
        {
            // Forwards the eight weight values from the config unchanged.
            SetGewichtStammInfo(
                    config.GewichtBasisNetto,
                    config.GewichtBasisBrutto,
                    config.GewichtLMENetto,
                    config.GewichtLMEBrutto,
                    config.GewichtVKNetto,
                    config.GewichtVKBrutto,
                    config.GewichtVPNetto,
                    config.GewichtVPBrutto
                );
        }

        public void SetGewichtStammInfo(decimal? gewichtBasisNetto, decimal? gewichtBasisBrutto, decimal? gewichtLMENetto, decimal? gewichtLMEBrutto, decimal? gewichtVKNetto, decimal? gewichtVKBrutto, decimal? gewichtVPNetto, decimal? gewichtVPBrutto)
        {
            GewichtBasisNetto = gewichtBasisNetto;
            GewichtBasisBrutto = gewichtBasisBrutto;
            GewichtLMENetto = gewichtLMENetto;
            GewichtLMEBrutto = gewichtLMEBrutto;
            GewichtVKNetto = gewichtVKNetto;
            GewichtVKBrutto = gewichtVKBrutto;
            GewichtVPNetto = gewichtVPNetto;
            GewichtVPBrutto = gewichtVPBrutto;
        }

        /// <summary>
        /// Berechnet die Mengenangaben der Positionsmenge neu.
        /// Achtung: Mengenart muss bereits bestimmt sein!
        /// </summary>
        public void Calculate()
        {
            // Calculate subpositions. No extra loop needed here.
            if (this.SubPositionen != null)
            {
                // Sub-positions are calculated first, and each one recurses into its own children.
                foreach (var subPosition in SubPositionen)
                    subPosition.Calculate();
            }

            // Rechne Menge neu aus. Ohne wechsel der Mengenart!
            Menge = MengenCalculator.GetMenge(MengeBasis ?? 0.0M, MengeArt ?? ArtikelMengenart.Basismaßeinheit, false);

            // Prüfe wurde mengneart gewechselt, wenn ja wechsle auf basiseinheit
            decimal? prueftage = MengenCalculator.GetMengeBasis(Menge.GetValueOrDefault(), MengeArt ?? ArtikelMengenart.Basismaßeinheit, false);
            // Converting Menge back to the base unit checks that the chosen unit holds the
            // quantity without loss. If it does not, the position switches to the base unit and
            // recomputes Menge there.
            if (prueftage != (MengeBasis ?? 0.0M))
            {
                MengeArt = ArtikelMengenart.Basismaßeinheit;
                Mengeneinheit = MengeBasisEinheit;
                Menge = MengenCalculator.GetMenge(MengeBasis ?? 0.0M, ArtikelMengenart.Basismaßeinheit, false);
            }


            // HandelseinheitMenge
            MengeHandelseinheiten = MengenCalculator.GetMengeHandel(MengeBasis ?? 0.0M);

            // Prüfe wurde mengenart gewechselt. Wenn ja wechsle wieder auf basis
            prueftage = MengenCalculator.GetMengeBasis(MengeHandelseinheiten ?? 0.0M, MengeartHandelseinheit ?? ArtikelMengenart.Basismaßeinheit, false);
            // Same round-trip check for the trade unit. On a mismatch, both the trade and the
            // consumer settings are reset to the base unit, and the trade count is recomputed with
            // a new calculator that reflects those settings.
            if (prueftage != (MengeBasis ?? 0.0M))
            {
                this.SetMengeArtHandelseinheit(ArtikelMengenart.Basismaßeinheit);
                // Consumer Mengenart 0 with one consumer unit per trade unit, named like the base
                // unit.
                this.SetMengeArtVerbrauchereinheit(0, 1, MengeBasisEinheit);
                MengeHandelseinheiten = MengenCalculator.GetMengeHandel(MengeBasis ?? 0.0M);
            }




            // Verbrauchereinheit
            MengeVerbrauchereinheiten = MengenCalculator.GetMengeVerbraucher(MengeBasis ?? 0.0M);
            prueftage = MengenCalculator.GetMengeBasis4Verbraucher(MengeVerbrauchereinheiten ?? 0.0M);
            // A null result from the consumer back-conversion skips the check, so the consumer
            // count is kept as the calculator returned it.
            if (prueftage != null && prueftage != (MengeBasis ?? 0.0M))
            {
                MengeartVerbrauchereinheit = 0;
                MEVerbrauchereinheit = MengeBasisEinheit;
                MengeVerbrauchereinheiten = MengeBasis;
            }

            // Verbrauchereinheit Menge
            if (MengeVerbrauchereinheiten > 0)
                MengeVerbrauchereinheitUmrechnung = (double)((MengeBasis ?? 0.0M) / (MengeVerbrauchereinheiten ?? -1));

            // Weights and pack layout run last, because they read Menge, MengeArt, MengeBasis and
            // MengeHandelseinheiten as just settled above.
            this.CalculateGewicht();
            this.CalculatePackschema();
        }

        #region Gewicht Einzelteil

        /// <summary>
        /// Berechnet das Nettogewicht eines einzelnen Einzelteils, wenn nicht bereits bestimmt ist.
        /// </summary>
        /// <returns>Das goforderte Nettogewicht des Einzelteils</returns>
        public decimal? EinzelGewichtBasisNetto()
        {
            // Sources are tried in this order: VP, VK, LME, then base weight. A null weight or
            // factor makes the comparison false and skips that branch. Example for VP: weight 12,
            // VK factor 6, VP factor 2 gives 12 / (6 * 2) = 1 per base unit.
            if (GewichtVPNetto > 0.0M && (MengeVKUmrechnung * MengeVPUmrechnung) > 0.0M)
                return GewichtVPNetto / (MengeVKUmrechnung * MengeVPUmrechnung);
            else if (GewichtVKNetto > 0.0M && MengeVKUmrechnung > 0.0M)
                return GewichtVKNetto / MengeVKUmrechnung;
            else if (GewichtLMENetto > 0.0M && MengeLagerUmrechnung > 0.0M)
                return GewichtLMENetto / MengeLagerUmrechnung;
            else if (GewichtBasisNetto > 0.0M)
                return GewichtBasisNetto;

            // Null when no weight source with a positive weight and factor exists.
            return null;
        }

        /// <summary>
        /// Berechnet das Bruttogewichtgewicht eines einzelnen Einzelteils, wenn nicht bereits bestimmt.
        /// </summary>
        /// <returns>Das goforderte Bruttogewicht des Einzelteils</returns>
        public decimal? EinzelGewichtBasisBrutto()
        {
            // Same source order and example as EinzelGewichtBasisNetto, applied to the gross
            // weights.
            if (GewichtVPBrutto > 0.0M && (MengeVKUmrechnung * MengeVPUmrechnung) > 0.0M)
                return GewichtVPBrutto / (MengeVKUmrechnung * MengeVPUmrechnung);
            else if (GewichtVKBrutto > 0.0M && MengeVKUmrechnung > 0.0M)
                return GewichtVKBrutto / MengeVKUmrechnung;
            else if (GewichtLMEBrutto > 0.0M && MengeLagerUmrechnung > 0.0M)
                return GewichtLMEBrutto / MengeLagerUmrechnung;
            else if (GewichtBasisBrutto > 0.0M)
                return GewichtBasisBrutto;
            return null;
        }
        #endregion

        public void CalculateGewicht()
        {
            // Both weights start at 0, so a Mengenart outside the four listed cases, such as
            // Nichts, leaves them at 0 and triggers the per-piece fallback below.
            Nettogewicht = 0.0M;
            Bruttogewicht = 0.0M;

            // The weight per unit of MengeArt is multiplied by Menge. A null weight or a null
            // Menge makes the result null.
            switch (MengeArt ?? ArtikelMengenart.Basismaßeinheit)
            {
                case ArtikelMengenart.Basismaßeinheit:
                    Nettogewicht = GewichtBasisNetto * Menge;
                    Bruttogewicht = GewichtBasisBrutto * Menge;
                    break;
                case ArtikelMengenart.Lagermaßeinheit:
                    Nettogewicht = GewichtLMENetto * Menge;
                    Bruttogewicht = GewichtLMEBrutto * Menge;
                    break;
                case ArtikelMengenart.Verkaufsmaßeinheit:
                    Nettogewicht = GewichtVKNetto * Menge;
                    Bruttogewicht = GewichtVKBrutto * Menge;
                    break;
                case ArtikelMengenart.Vertriebspackungsmaßeinheit:
                    Nettogewicht = GewichtVPNetto * Menge;
                    Bruttogewicht = GewichtVPBrutto * Menge;
                    break;
            }

            // The fallback applies only to an exact 0, not to null. Example: VK weight 0 and
            // MengeBasis 10 with a per-piece net weight of 1.5 gives 15.
            if (Nettogewicht == 0.0M)
                Nettogewicht = this.EinzelGewichtBasisNetto() * MengeBasis;

            if (Bruttogewicht == 0.0M)
                Bruttogewicht = this.EinzelGewichtBasisBrutto() * MengeBasis;
        }

        /// <summary>
        /// Berechnet die Packschema-Anzahl.
        /// </summary>
        /// <remarks>
        /// Man kann leider nicht das Gesamtpackschem berechen!
        /// </remarks>
        public void CalculatePackschema()
        {
            // Any value that is not positive, including null, becomes 0 here; a null AnzahlLagen
            // stays null because the comparison below is false for it.
            if (!(this.AnzahlIEKartonProLage > 0))
                AnzahlIEKartonProLage = 0;

            if (this.AnzahlLagen < 0)
                AnzahlLagen = 0;

            // Cartons per layer, when known, decide the layer count, rounded up. Example: 25 trade
            // units at 10 per layer give 2.5, so 3 layers. Otherwise 25 units over 4 layers give
            // 6.25, so 7 per layer.
            if ((this.AnzahlIEKartonProLage ?? 0) > 0)
            {
                decimal erg = (MengeHandelseinheiten ?? 0.0M) / (this.AnzahlIEKartonProLage ?? 0);
                AnzahlLagen = (int)Math.Ceiling(erg);
            }
            else if ((AnzahlLagen ?? 0) > 0)
            {
                decimal erg = (MengeHandelseinheiten ?? 0.0M) / (this.AnzahlLagen ?? 0);
                AnzahlIEKartonProLage = (int)Math.Ceiling(erg);
            }

            // With any positive trade quantity, both counts are raised to at least 1, so a
            // position with goods never reports an empty layout.
            if (MengeHandelseinheiten > 0 && !(AnzahlIEKartonProLage > 0))
            {
                AnzahlIEKartonProLage = 1;
            }

            if (MengeHandelseinheiten > 0 && !(AnzahlLagen > 0))
            {
                AnzahlLagen = 1;
            }
        }

        internal void ResetMenge()
        {
            // Clears the base quantity, zeroes the charge quantities while keeping the charges,
            // drops all serial numbers, and recalculates every derived value at zero.
            decimal newMenge = 0.0M;
            MengeBasis = newMenge;
            this.Chargen.ForEach(c => c.Menge = 0.0M);
            this.Seriennummern.Clear();
            Calculate();
        }

        public void SetMenge(MengePositionItem menge)
        {
            // The base quantity is saved before the reset, because AurPalCalc.Calculate receives
            // it as the prior value.
            decimal mengeBasisOld = this.MengeBasis ?? 0;

            // The reset zeroes charges and clears serial numbers, so the incoming charges and
            // serial numbers replace the old ones instead of adding to them.
            ResetMenge();
            // Only MengeBasis is assigned here. The derived quantities are not recomputed by this
            // method; it goes on to the parent palette's Calculate(true), which is skipped when
            // there is no parent, and then to AurPalCalc.Calculate.
            MengeBasis = menge.MengeBasis;

            foreach (var charge in menge.Chargen)
                this.Chargen.Merge(new PalettePosChargeItem() { Charge = charge.Charge, Menge = charge.Menge });

            foreach (var newSerial in menge.Seriennummern)
                this.Seriennummern.Add(new PalettePosSerienNummerItem() { Seriennummer = newSerial.Seriennummer });

            this.ParentPalette?.Calculate(true);
            AurPalCalc.Calculate(this, mengeBasisOld);
        }

        public void AddMenge(MengePositionItem menge)
        {
            this.AddMenge(menge, false);
        }

        public void AddMenge(MengePositionItem menge, bool ignoreBestand)
        {
            // When the palette is not in stock and the caller does not override, the position is
            // zeroed first, so the sum read next is effectively just the incoming quantity.
            if (this.ParentPalette.IstInBestand == false && ignoreBestand == false)
                ResetMenge();

            // Snapshot of the current quantity and charges, added to in memory and written back
            // through SetMenge.
            var addToMenge = this.ToMengePosition();
            addToMenge.Add(menge);

            this.SetMenge(addToMenge);
        }

        public void SubstractMenge(MengePositionItem menge, bool allowNegative = false)
        {
            try
            {
                // A subtraction result is computed in memory first. When allowNegative is false
                // and the Substract call rejects the request with an InvalidOperationException,
                // SetMenge is never reached.
                var substractFromMenge = this.ToMengePosition();

                substractFromMenge.Substract(menge, allowNegative);

                // An InvalidOperationException is rethrown with the position key in front of its
                // message. Building that key throws again if Versandeinheit is not above 0.
                this.SetMenge(substractFromMenge);
            }
            catch (InvalidOperationException ex)
            {
                // Ex verstümmeln und neue wiete
                throw new InvalidOperationException($"Versandeinheitposition '{CollectionKey}'. Menge subtrahieren fehler: {ex.Message}");
            }
            catch (Exception)
            {
                // Other exception types pass through unchanged.
                throw;
            }
        }

        public MengePositionItem ToMengePosition()
        {
            // The storage place comes from the parent palette, with 0 when it has none. The
            // charges and serial numbers are converted into position collections.
            var result = new MengePositionItem()
            {
                LagerPlatzId = ParentPalette.LagerplatzID ?? 0,
                MengeBasis = this.MengeBasis ?? 0,
                Chargen = this.Chargen.ToChargePositionItemCollection(),
                Seriennummern = this.Seriennummern.ToSeriennummerPositionItemCollection(),
            };

            return result;
        }

        public bool IsIdentical(PalettePosItem palettePosItem)
        {
            // Positions match only when their user-defined fields, their quantities with charges
            // and serial numbers, and their sub-positions all match. Key and article fields are
            // not compared, and the first difference ends the check.
            if (this.UserDefinedFields.IsIdentical(palettePosItem.UserDefinedFields) == false)
                return false;

            if (this.ToMengePosition().EqualsMenge(palettePosItem.ToMengePosition()) == false)
                return false;

            if (this.SubPositionen.IsIdentical(palettePosItem.SubPositionen) == false)
                return false;

            return true;
        }
    }
}
