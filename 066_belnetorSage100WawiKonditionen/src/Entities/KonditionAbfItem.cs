/*
 * Holds one condition applied to a document position: the inherited condition data, the position
 * and document ids, and the computed base and amount in two currency views. Calculate stores the
 * bases and derives each amount from KonditionSatz. All money getters round to
 * DezimalstellenPreis.
 */
using belnetor.Sage100.Wawi.Konditionen.Entities;
using System;
using System.Collections.Generic;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Newtonsoft.Json;


namespace belnetor.Sage100.Wawi.Konditionen.Entities
{
    public class KonditionAbfItem : KonditionItem
    {
        public int BelPosID { get; set; }

        public int BelId { get; set; }

        public int? Tan { get; set; }

        /// <summary>
        /// BezeichnungListe and BezeichnungGruppe hide the base properties of the same name, so
        /// code that holds the object as KonditionItem reads the base values.
        /// </summary>
        public string BezeichnungListe { get; set; }

        public string BezeichnungGruppe { get; set; }

        private decimal? _basis;
        public decimal? Basis
        {
            // A null value reads as 0, and a null DezimalstellenPreis means 0 places. Math.Round
            // rounds midpoints to even, so 12.345 with 2 places gives 12.34.
            get => Math.Round(_basis ?? 0, DezimalstellenPreis ?? 0);
            set => _basis = value;
        }

        private decimal? _basisEW;

        [SqlIgnoreProperty]
        public decimal? BasisEW
        {
            get => Math.Round(_basisEW ?? 0, DezimalstellenPreis ?? 0);
            set => _basisEW = value;
        }

        public KonditionAbfItem Clone(bool deep = true)
        {
            // MemberwiseClone would share the list reference, so the clone always gets a fresh
            // list. A shallow clone keeps that list empty.
            var clone = (KonditionAbfItem)MemberwiseClone();
            clone.KonditionArtikelList = new List<KonditionArtikelItem>();
            if (!deep) return clone;

            foreach (KonditionArtikelItem artikel in KonditionArtikelList)
                clone.KonditionArtikelList.Add(artikel.Clone());
            return clone;
        }

        private decimal? _betrag;

        public decimal? Betrag
        {
            get => Math.Round(_betrag ?? 0, DezimalstellenPreis ?? 0);
            set => _betrag = value;
        }

        private decimal? _betragEW;

        [SqlIgnoreProperty]
        public decimal? BetragEW
        {
            get => Math.Round(_betragEW ?? 0, DezimalstellenPreis ?? 0);
            set => _betragEW = value;
        }

        public void Calculate(decimal basis, decimal basisEW)
        {
            // The amounts are computed from the unrounded arguments, not from the rounded Basis
            // getters.
            Basis = basis;
            BasisEW = basisEW;
            Betrag = CalculateBetrag(basis);
            BetragEW = CalculateBetrag(basisEW);
        }

        public decimal CalculateBetrag(decimal basis)
        {
            // The amount is the percentage KonditionSatz of the base. KonditionSatz is already
            // rounded to DezimalstellenSatz by its getter. Example: basis 200 and Satz 2.5 give
            // 200 × 0.025 = 5.
            return Mathematic.Round(basis * ((KonditionSatz ?? 0) / 100), DezimalstellenPreis ?? 0);
        }

        [SqlIgnoreProperty]
        public decimal? Sonderpreis { get; set; }
    }
}
