/*
 * Holds one account/article rule row with optional country, account and article filters, a mode,
 * message settings and a validity window, and scores how specific its filters are. Properties
 * marked SqlIgnoreProperty are not mapped to columns. Clone and CopyItem make shallow copies, and
 * CopyItem resets its copy to a new, inactive record.
 */
using System;
using belnetor.Shared.Data;
// ReSharper disable UnusedAutoPropertyAccessor.Global

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities
{
    public class KontoArtikelItem
    {
        [SqlColumnNameProperty("ID")]
        public int Id { get; set; }
        [SqlIgnoreProperty]
        public bool IstBetroffen { get; set; }

        public short Mandant { get; set; }

        public string KtoArt { get; set; }

        /// <summary>Landgruppe optional</summary>
        public int? Landgruppe { get; set; }
        /// <summary>Land Optional</summary>
        public string Land { get; set; }

        /// <summary>Kontogruppe Optional</summary>
        public string KtoGruppe { get; set; }
        /// <summary>Kontonummer Optional</summary>
        public string Kto { get; set; }

        /// <summary>Artikelgruppe von, optional</summary>
        public string ArtikelgruppeVon { get; set; }
        /// <summary>Artikelgruppe bis, optional</summary>
        public string ArtikelgruppeBis { get; set; }
        /// <summary>Artikelnummer, optional</summary>
        public string Artikelnummer { get; set; }
        /// <summary>AuspraegungID, Optional</summary>
        [SqlColumnNameProperty("AuspraegungID")]
        public int? AuspraegungId { get; set; }
        /// <summary>Artikelvariante</summary>
        [SqlIgnoreProperty]
        public string ArtikelVariante { get; set; }
        /// <summary>Artikelmatchcode</summary>
        [SqlIgnoreProperty]
        public string ArtikelMatchcode { get; set; }

        public short Modus { get; set; }

        [SqlIgnoreProperty]
        public KontoArtikelModusItem ModusItem { get; set; }

        public Konstanten.KontoArtikelMeldungModes MeldungModus { get; set; }

        public string MeldungEmailAdresse { get; set; }

        public DateTime? DatumVon { get; set; }
        public DateTime? DatumBis { get; set; }

        public bool Unbefristet { get; set; }

        public string Registriernummer { get; set; }

        public decimal? LiefermengeMaximal { get; set; }

        public string Kommentar { get; set; }
        /// <summary>Aktiv</summary>
        public bool Aktiv { get; set; }

        public byte[] Timestamp { get; set; }

        /// <summary>Selektivität</summary>
        public int Selektivitaet { get; set; }

        /// <summary>
        /// Adds one power-of-two weight per filter that is set: Landgruppe 2, Land 4, KtoGruppe 8,
        /// Kto 16, then a group range 32 or a single group 64, then Artikelnummer 128, plus 256 for
        /// a variant. Each weight exceeds the sum of all lower ones, so a higher filter outweighs
        /// any combination below it. Example: Kto and an Artikelnummer with variant 5 give
        /// 16+128+256 = 400.
        /// </summary>
        [SqlIgnoreProperty]
        public int CalculateSelektivitaet()
        {
            int sel = 0;
            if (!Landgruppe.HasValue || Landgruppe == 0)
                sel += 0;
            else
                sel += (int)Math.Pow(2, 1);

            if (string.IsNullOrEmpty(Land))
                sel += 0;
            else
                sel += (int)Math.Pow(2, 2);

            if (string.IsNullOrEmpty(KtoGruppe))
                sel += 0;
            else
                sel += (int)Math.Pow(2, 3);

            if (string.IsNullOrEmpty(Kto))
                sel += 0;
            else
                sel += (int)Math.Pow(2, 4);

            // Nothing is added only when both bounds are empty. If one bound is empty and the
            // other set, they differ, so the pair counts as a range (32).
            if (string.IsNullOrEmpty(ArtikelgruppeVon) && string.IsNullOrEmpty(ArtikelgruppeBis))
                sel += 0;
            else
            {
                // gleich oder unterschiedlich?
                if (ArtikelgruppeVon != ArtikelgruppeBis)
                    sel += (int)Math.Pow(2, 5);
                else
                    sel += (int)Math.Pow(2, 6);
            }

            if (string.IsNullOrEmpty(Artikelnummer))
                sel += 0;
            else
            {
                sel += (int)Math.Pow(2, 7);
                // The variant weight counts only inside the article branch, so an AuspraegungId
                // without an Artikelnummer adds nothing.
                if (AuspraegungId.HasValue && AuspraegungId > 0)
                    sel += (int)Math.Pow(2, 8);
            }

            return sel;
        }

        /// <summary>
        /// Clone (Not Copy) Item.
        /// </summary>
        /// <returns>new Item (MemberwiseClone)</returns>
        public KontoArtikelItem Clone()
        {
            // MemberwiseClone copies references, so the clone shares ModusItem and the Timestamp
            // array with the original.
            return (KontoArtikelItem)MemberwiseClone();      
        }

        /// <summary>
        /// Get new Item (Clone) with "ID = 0" and "Aktiv = 0".
        /// </summary>
        /// <returns>new Kopie Item (Clone)</returns>
        public KontoArtikelItem CopyItem()
        {
            // Id becomes 0 and Aktiv becomes false, while every other field, including Timestamp
            // and Selektivitaet, is carried over.
            KontoArtikelItem clone = Clone();
            clone.Id     = 0;
            clone.Aktiv  = false;
            return clone;
        }
    }
}
