/*
 * Represents one position on a pallet or shipping unit, with its article, quantities in several
 * units, batches, serial numbers and nested sub-positions. ToMenge and SetMenge move the base
 * quantity, batches and serial numbers to and from a MengePosition. SetMenge derives Menge from
 * MengeBasis with a MengenCalculator built from this position's own unit columns. Clone copies the
 * object and gives the copy its own sub-position, batch and serial lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Extensions.Data;
using belnetor.Extensions.Data.FromSage;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaPalettenPos", "abaPalettePos")]
    public class PalettenPosItem : UserDefinedFieldEntityBase
    {
        #region Collection Keys

        [SqlIgnoreProperty()]
        public string CollectionKey
        {
            get
            {
                // An unsaved position, with Versandeinheit 0, gets a fresh GUID on every read, so
                // its key is never stable between two calls. Otherwise the key is, for example,
                // "1234:2024:7".
                if (Versandeinheit == 0)
                    return Guid.NewGuid().ToString();
                else
                    return $"{Versandeinheit}:{Belegjahr}:{StID}";
            }
        }

        #endregion Collection Keys

        #region Stammdaten

        [SqlIgnoreProperty()]
        public ArtikelItem ArtikelItem {get; set;}

        /// <summary>
        /// Picks the article variant whose AuspraegungID matches this position's AuspraegungID.
        /// </summary>
        [SqlIgnoreProperty()]
        public ArtikelVariantenItem ArtikelVariant => ArtikelItem.Varianten.Find(x => x.AuspraegungID == AuspraegungID);


        #endregion Stammdaten

        #region Chargen und Mengen

        public MengePosition ToMenge()
        {
            // A missing MengeBasis becomes 0.
            var menge = new MengePosition
                        {
                            MengeBasis = MengeBasis.GetValueOrDefault(),
                            Chargen = new Dictionary<string, ChargePosition>()
                        };

            // Batches are keyed by lower-cased name. Two batches that differ only in case produce
            // the same key, and Dictionary.Add throws for the second one.
            foreach (var item in Chargen)
                menge.Chargen.Add(item.Charge.ToLower(),
                                  new ChargePosition {Charge = item.Charge, Menge = item.Menge.GetValueOrDefault()});

            foreach (var seriennummer in Serien)
                menge.SerienNrn.Add(seriennummer.Seriennummer.ToLower(),
                                    new SerienNrPosition {SerienNr = seriennummer.Seriennummer});

            return menge;
        }

        public void SetMenge(MengePosition menge)
        {
            MengeBasis = menge.MengeBasis;
            // Menge is recomputed in the unit named by MengeArt, using this position's stored
            // factors and decimal places.
            Menge = new MengenCalculator(this).GetMenge(MengeBasis.GetValueOrDefault(),
                                                        (ArtikelMengenart) MengeArt.Value);

            // A snapshot of cloned batches is taken before the list is cleared. Matching batches
            // can then be reused, keeping their GUID, keys and indexes, without changing the
            // original objects.
            var chargen = new List<PalettenPosChargenItem>(Chargen.Select(a => a.Clone()));
            Chargen.Clear();
            foreach (var chValue in menge.Chargen.Select(a => a.Value))
            {
                // Existing batches are matched case-insensitively by name. Batches that are not in
                // the incoming MengePosition are dropped.
                var pos = chargen.Find(x => x.Charge.ToLower() == chValue.Charge.ToLower());
                if (pos == null)
                {
                    pos = new PalettenPosChargenItem();
                    pos.Charge = chValue.Charge;
                    pos.Menge = chValue.Menge;
                }

                pos.Menge = chValue.Menge;
                Chargen.Add(pos);
            }

            // Serial numbers are replaced completely. The new items carry only the number, with no
            // other fields set.
            Serien.Clear();
            foreach (var sn in menge.SerienNrn)
            {
                Serien.Add(new PalettenPosSerienNrItem() {Seriennummer = sn.Value.SerienNr});
            }
        }

        #endregion Chargen und Mengen

        #region Daten

        [Key] public short Mandant { get; set; }
        [Key] public long Versandeinheit { get; set; }
        [Key] public short Belegjahr { get; set; }
        [Key] public int StID { get; set; }
        public int? ReferenzStID { get; set; }
        public short? StuecklistenTyp { get; set; }
        public short StuecklistenAndruck { get; set; }

        [SqlIgnoreProperty()]
        public bool StuecklistenAndruckBool
        {
            // Only -1 counts as true, so any other stored value, such as 1, reads as false.
            // Setting true stores -1 and setting false stores 0.
            get => StuecklistenAndruck == -1;
            set
            {
                if (value) StuecklistenAndruck = -1;
                else StuecklistenAndruck = 0;
            }
        }


        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public decimal? Menge { get; set; }
        public decimal? MengeHandelseinheiten { get; set; }
        public decimal? MengeVerbrauchereinheiten { get; set; }
        public string   Mengeneinheit { get; set; }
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
        public string StatusBearbeiter { get; set; }
        public DateTime? StatusDatum { get; set; }
        public System.Guid GUID { get; set; }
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

        /// <summary>
        /// User-defined fields are looked up under "abaPalettePos", the second name given in the
        /// table attribute.
        /// </summary>
        public override string UserDefinedFieldsClassName => "abaPalettePos";

        [SqlIgnoreProperty()]
        public List<PalettenPosItem> SubPositionen { get; set; } = new List<PalettenPosItem>();

        [SqlIgnoreProperty()]
        public List<PalettenPosChargenItem> Chargen { get; set; } = new List<PalettenPosChargenItem>();

        [SqlIgnoreProperty()]
        public List<PalettenPosSerienNrItem> Serien { get; set; } = new List<PalettenPosSerienNrItem>();

        #endregion Daten

        public PalettenPosItem Clone()
        {
            // MemberwiseClone shares references such as ArtikelItem, so the three lists are
            // rebuilt below with cloned elements. This keeps changes to the copy's sub-positions,
            // batches and serial numbers away from the original.
            var pos = (PalettenPosItem) MemberwiseClone();
            pos.SubPositionen = new List<PalettenPosItem>();
            pos.SubPositionen.AddRange(this.SubPositionen.Select(a => a.Clone()));
            pos.Chargen = new List<PalettenPosChargenItem>();
            pos.Chargen.AddRange(this.Chargen.Select(a => a.Clone()));
            pos.Serien = new List<PalettenPosSerienNrItem>();
            pos.Serien.AddRange(this.Serien.Select(a => a.Clone()));
            return pos;
        }
    }
}
