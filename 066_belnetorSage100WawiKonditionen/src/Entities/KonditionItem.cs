/*
 * Holds a condition header from abaKonditionen: its list, group, validity range, accounts,
 * rounding settings and tier settings. It also carries its item rows and some values that are not
 * columns, such as the display labels, CollectionKey and UUID. Clone copies a header either with
 * copies of its item rows or with an empty row list.
 */
using System;
using System.Collections.Generic;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;

namespace belnetor.Sage100.Wawi.Konditionen.Entities
{
    public class KonditionItem
    {
        public short Mandant { get; set; }

        public int KonditionID { get; set; }

        public short Ebene { get; set; }

        public string KonditionListeID { get; set; }

        public string KonditionGruppe { get; set; }

        private decimal? _konditionSatz;
        public decimal? KonditionSatz
        {
            // A null rate reads as 0, and a null DezimalstellenSatz means 0 places. Example: 2.456
            // with 2 places reads as 2.46.
            get => Math.Round(_konditionSatz ?? 0, DezimalstellenSatz ?? 0);
            set => _konditionSatz = value;
        }

        /// <summary>
        /// Filled from ELBELORGruppen when loaded through KonditionenData.Get.
        /// </summary>
        [SqlIgnoreProperty]
        public string BezeichnungListe { get; set; }

        [SqlIgnoreProperty]
        public string BezeichnungGruppe { get; set; }

        public DateTime? GueltigVon { get; set; }

        public DateTime? GueltigBis { get; set; }

        public string ErloesminderungsKonto { get; set; }

        public string RueckstellungKonto { get; set; }

        public short? DezimalstellenPreis { get; set; }

        public short? DezimalstellenSatz { get; set; }

        public Constants.KonditionTyp? KonditionTyp { get; set; }

        public decimal? StaffelMenge { get; set; }

        public Constants.StaffelMengeart? StaffelME { get; set; }

        public string Qualifier { get; set; }

        public Constants.StaffelKonditionModus? StaffelKonditionModus { get; set; }

        [SqlIgnoreProperty]
        public string Kunden { get; set; }

        [SqlIgnoreProperty]
        public bool IsSortimentStaffelKondition { get => KonditionTyp == Sage100.Wawi.Konditionen.Constants.KonditionTyp.StaffelPreis || KonditionTyp == Sage100.Wawi.Konditionen.Constants.KonditionTyp.StaffelRabatt; }

        [SqlIgnoreProperty]
        public List<KonditionArtikelItem> KonditionArtikelList = new List<KonditionArtikelItem>();

        [SqlIgnoreProperty]
        public string CollectionKey { get => string.Format("{0}:{1}", KonditionID, KonditionListeID); }

        public KonditionItem Clone(bool deep = true)
        {
            var clone = (KonditionItem)MemberwiseClone();
            // A fresh list keeps the clone from sharing item rows with the source. With deep set
            // to false it stays empty.
            clone.KonditionArtikelList = new List<KonditionArtikelItem>();
            if (!deep) return clone;

            foreach (KonditionArtikelItem artikel in KonditionArtikelList)
                clone.KonditionArtikelList.Add(artikel.Clone());
            return clone;
        }

        [SqlIgnoreProperty]
        public string UUID { get; set; }

        [SqlIgnoreProperty]
        public decimal? Sonderpreis { get; set; }

        public bool? AlleArtikelBeruecksichtigen { get; set; }
    }
}
