/*
 * Extends KostenBaseItem with the data of one confirmation: its type, document id, item and batch,
 * supplier, start date, hours, quantity and several actual cost totals. It also carries three
 * nested collections: sub-order costs and two lists of additional cost items. Each collection is
 * created on first access, so readers never get null.
 */
using belnetor.Chargenkosten.Entities;
using System.Collections.Generic;
using System;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;

namespace belnetor.Sage100.Wawi.Chargenkosten.Entities
{
    public class RmKosten : KostenBaseItem
    {
        private AuftraegeKosten _subAuftraege;
        private IList<BelegeZusatzkostenChargenItem> _zusatzkostenBelege;
        private IList<ChargenKostenDataItem> _zusatzkostenAusChargenkosten;

        public ChargenkostenEnum.RueckmeldungsTyp RueckmeldungTyp { get; set; }
        public int BelId { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }
        public string Lieferant { get; set; }
        public DateTime MinDatumStart { get; set; }
        public decimal AnzahlStunden { get; set; }
        public decimal Menge { get; set; }
        public decimal IstLokostenBetriebGes { get; set; }
        public decimal IstApkostenBetriebGes { get; set; }
        public decimal IstGesamtpreis { get; set; }
        
        /// <summary>
        /// Unlike the two lists, this collection can also be replaced through the setter. Setting
        /// it to null makes the next read create a new empty AuftraegeKosten.
        /// </summary>
        public AuftraegeKosten SubAuftrage
        {
            get { return _subAuftraege ?? (_subAuftraege = new AuftraegeKosten()); }
            set { _subAuftraege = value; }
        }

        /// <summary>
        /// There is no setter, so the list can only be filled through the instance the getter
        /// returns.
        /// </summary>
        public IList<BelegeZusatzkostenChargenItem> ZusatzkostenBelege
        {
            get { return _zusatzkostenBelege ?? (_zusatzkostenBelege = new List<BelegeZusatzkostenChargenItem>()); }
        }

        public IList<ChargenKostenDataItem> ZusatzkostenAusChargenkosten
        {
            get { return _zusatzkostenAusChargenkosten ?? (_zusatzkostenAusChargenkosten = new List<ChargenKostenDataItem>()); }
        }
    }
}
