/*
 * Represents one node of a bill-of-materials tree: each instance wraps one article with its
 * variant, and Ressourcen holds the child nodes. Decimal places and the batch requirement are read
 * live from the wrapped ArtikelItem, with missing values read as 0. Factor and ProMenge scale a
 * quantity into the parent through MengeInParent.
 */
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class ArtikelStructure
    {
        public readonly ArtikelItem ArtikelItem;  
        public readonly int AuspraegungId;  
        public readonly string Variante;

        public string Standort;
        public DateTime? Liefertermin;
        public Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp StuecklistenTyp;
        public short Chargenpflicht
        {
            get { return ArtikelItem.Chargenpflicht.GetValueOrDefault(); }
        }
        public short ProductionDays;
        public short BasisNks
        {
            get { return ArtikelItem.DezimalstellenBasis.GetValueOrDefault(); }
        }
        public short LagerNks
        {
            get { return ArtikelItem.DezimalstellenLager.GetValueOrDefault(); }
        }

        /// <summary>
        /// Factor and ProMenge both start at one and turn an assignment of zero back into one, so
        /// MengeInParent never divides by zero.
        /// </summary>
        private decimal _factor = decimal.One;
        public decimal Factor
        {
            get { return _factor; }
            set
            {
                _factor = value;
                if (_factor == decimal.Zero)
                    _factor = 1;
            }
        }

        private decimal _proMenge = decimal.One;
        public decimal ProMenge
        {
            get { return _proMenge; }
            set
            {
                _proMenge = value;
                if (_proMenge == decimal.Zero)
                    _proMenge = 1;

            }
        }

        /// <summary>
        /// Tiefe Strukturierung der Stueckliste Artikel
        /// </summary>
        public ArtikelStructure()
        {   
        }
        
        public ArtikelStructure(ArtikelItem artikel, int auspraegungId, string variante)
            : this()
        {
            ArtikelItem = artikel;
            AuspraegungId = auspraegungId;
            Variante = variante;
        }

        private List<ArtikelStructure> _ressourcen;

        public List<ArtikelStructure> Ressourcen
        {
            // The list is created on first access, so Ressourcen is never null.
            get { return _ressourcen ?? (_ressourcen=new List<ArtikelStructure>()); }
        }

        public decimal MengeInParent(decimal menge)
        {
            // Scales by Factor/ProMenge, then truncates (does not round) to BasisNks decimals. For
            // example, menge 10, Factor 1, ProMenge 3 and BasisNks 2 give 3.333… → 333.33 → floor
            // 333 → 3.33.
            return Math.Floor((menge * Factor / ProMenge) * (decimal)Math.Pow(10, BasisNks)) / (decimal)Math.Pow(10, BasisNks);
        }
    }
}
