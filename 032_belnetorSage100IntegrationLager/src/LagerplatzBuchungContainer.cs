/*
 * Collects stock-place booking data by extending the Renlarex booking type with source and target
 * places and a method that adds quantity lines into one booking.
 */
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using belnetor.Shared;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Lager
{
    public class LagerplatzBuchungContainer : LagerplatzBuchung
    {
        public LagerplatzBuchungContainer(Mandant initialerMandant, DateTime initialesApplikationsDatum, short initialesMandantenJahr) : base(initialerMandant, initialesApplikationsDatum, initialesMandantenJahr)
        {
            ChargenCollection = new ChargenEintragCollection();
            SerienNummernCollection = new SeriennummernEintragCollection();
        }
        public Lagerplatz ZielLagerplatz { get; set; }

        public Lagerplatz HerkunftsLagerplatz { get; set; }

        /// <summary>
        /// Adds the line's base quantity to the running total and recomputes the storage quantity
        /// from that total, not from the line: 2 then 3 base units give MengeBasis 5, and
        /// MengeLager is computed from 5. Batches are merged and serials appended into the
        /// collections created by the constructor.
        /// </summary>
        public void AddMenge(MengePositionItem menge, belnetor.Shared.Data.MengenCalculator calc)
        {
            MengeBasis += menge.MengeBasis;
            MengeLager = calc.GetMenge(MengeBasis, ArtikelMengenart.Lagermenge);

            ChargenCollection.Merge(menge.Chargen.ToChargenEintragCollection());
            SerienNummernCollection.AddRange(menge.Seriennummern.ToSeriennummernEintragCollection());
        }
    }
}
