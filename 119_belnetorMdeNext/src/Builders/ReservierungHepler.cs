using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Item;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Builders
{
    /// <summary>
    /// Works out how much stock stays free once reservations for one document position's article
    /// are taken away, and trims stock collections to match.
    /// </summary>
    public class ReservierungHepler
    {
        private readonly MdeBelegBuilderBase _mdeBuilder;
        private readonly MdeBelegPosition _mdepos;
        /// <summary>
        /// Document-type setting 10008, read in Init; 0 (HelperMode.NoReservierung) stops Init
        /// before any reservations load.
        /// </summary>
        private short _mode;
        public short Mode { get => _mode; }

        /// <summary>Values of Mode (document-type setting 10008): 0 leaves reservations out.</summary>
        public static class HelperMode
        {
            public const short NoReservierung = 0;
            public const short EigeneReservierung = 1;
        }
        /// <summary>
        /// Stays empty until Init has run with a nonzero mode, and each SubstructReservierung
        /// overload returns its input unchanged while it is empty.
        /// </summary>
        public List<ReservierungItem> Reservierungen { get; private set; } = new List<ReservierungItem>();

        public ReservierungHepler(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos)
        {
            _mdeBuilder = mdeBuilder;
            _mdepos = mdePos;
        }

        /// <summary>
        /// Folds reservations by article, variant, place (null becomes 0) and charge (blank becomes
        /// ""), signing each amount by its ReservierungWirkung. For example, 5 with effect 1 and 2
        /// with effect -1 on one key give 3. The result carries effect 1 so later sums do not apply
        /// the sign a second time. Only the key fields, the summed quantity and the first item's
        /// BestandBasis carry over.
        /// </summary>
        private void GroupReservierungen()
        {
            var reserverungSum = Reservierungen
               .GroupBy(a => new { a.Artikelnummer, a.AuspraegungID, PlatzID = a.PlatzID ?? 0, Charge = string.IsNullOrWhiteSpace(a.Charge) ? "": a.Charge })
               .Select(a => new ReservierungItem()
               {
                   Artikelnummer = a.Key.Artikelnummer,
                   AuspraegungID = a.Key.AuspraegungID,
                   Charge = a.Key.Charge,
                   PlatzID = a.Key.PlatzID,
                   MengeBasis = a.Sum(r => (r.MengeBasis ?? 0) * r.ReservierungWirkung),
                   BestandBasis = a.First().BestandBasis,
                   ReservierungWirkung = 1
               }).ToList();

            Reservierungen = reserverungSum;
        }

        /// <summary>
        /// Must run before any reservation query or subtraction, because every other member reads
        /// the list that it fills.
        /// </summary>
        public async Task Init()
        {
            _mode = _mdeBuilder.MdeBelegart.GetProperty<short>(10008);
            if ( _mode == 0) 
                return;

            var p = new DataProviders.ReservierungDataProvider(null);
            // Loads reservations for the article, variant and storage place of the position.
            Reservierungen = (await p.Get(_mdepos.Artikelnummer, _mdepos.AuspraegungID, _mdepos.LagerPlatzID)).ToList();

            // Drops reservations whose document and position match a reference of the target
            // position, so those reservations do not reduce the stock offered for it. This happens
            // before grouping, while the document IDs are still present.
            if (_mdepos.SollBelegPosition != null)
            {
                foreach (var sollRef in _mdepos.SollBelegPosition.Referenzen)
                {
                    // Remove alle eignen Reservierungen des SollBelege and
                    Reservierungen.RemoveAll(a => a.BelID == sollRef.ReferenzBelID && a.BelPosID == sollRef.ReferenzBelPosID);
                }
            }

            GroupReservierungen();
        }

        public decimal GetReservierteMengeBasis()
        {
            return Reservierungen.Sum(a => (a.MengeBasis ?? 0) * (a.ReservierungWirkung ?? 0));
        }

        /// <summary>
        /// Filters on shipping unit, document year and StID fields, which the grouped items built
        /// in Init do not carry over.
        /// </summary>
        public decimal GetReservierteMengeBasis(long versandeinheit, short belegjahr, int stId)
        {
            return Reservierungen
                .Where(a => a.Versandeinheit == versandeinheit && a.Belegjahr == belegjahr && a.StID == stId)
                .Sum(a => (a.MengeBasis ?? 0) * (a.ReservierungWirkung ?? 0));
        }

        private void SubstructReservierung(Data.ArtikelBestandItem bestand)
        {
            // Place 0 matches any place. This includes reservations whose place was null before
            // grouping. Article numbers are compared without regard to case.
            var lbgReservierungen = Reservierungen
                .Where(a => (a.PlatzID == bestand.LagerplatzId || a.PlatzID == 0)
                && (a.Artikelnummer.ToLower() == bestand.Artikelnummer.ToLower() && a.AuspraegungID == bestand.AuspraegungId))
                .ToList();

            if (bestand.Chargen.Any())
            {
                foreach (var charge in bestand.Chargen)
                {
                    foreach (var reservierung in lbgReservierungen.Where(a => a.Charge.ToLower() == charge.Charge.ToLower()))
                    {
                        // Caps the charge at the stock left after the reservation: BestandBasis 10
                        // minus MengeBasis 4 limits a charge of 8 to 6.
                        charge.Bestand = Math.Min(reservierung.BestandBasis - (reservierung.MengeBasis ?? 0), charge.Bestand);
                        if (charge.Bestand <= 0)
                            charge.Bestand = 0;
                    }

                    // The place total becomes the sum of its charges.
                    bestand.Bestand = bestand.Chargen.Sum(a => a.Bestand);
                }
            }
            else
            {
                foreach (var reservierung in lbgReservierungen)
                {
                    // This branch has no clamp at 0. The public overloads drop entries that are
                    // not positive instead.
                    bestand.Bestand = Math.Min(reservierung.BestandBasis - (reservierung.MengeBasis ?? 0), bestand.Bestand);
                }
            }
        }

        public void SubstructReservierung(Dictionary<string, Data.ArtikelBestandItem> bestaende)
        {
            if (!Reservierungen.Any())
                return;

            foreach (var bestand in bestaende.Values)
                SubstructReservierung(bestand);

            // Entferne alle Bestände deren Bestand durch die Reservierungen aufgebraucht ist
            foreach (var b in bestaende.Where(a => a.Value.Bestand <= 0).ToList())
                bestaende.Remove(b.Key);
        }

        /// <summary>
        /// Items are changed in place, and only those with stock above 0 are returned.
        /// </summary>
        public List<Data.ArtikelBestandItem> SubstructReservierung(IEnumerable<Data.ArtikelBestandItem> bestaende)
        {
            if (!Reservierungen.Any())
                return bestaende.ToList();

            foreach (var bestand in bestaende)
                SubstructReservierung(bestand);

            return bestaende.Where(a => a.Bestand > 0).ToList();
        }

        public IEnumerable<Data.ChargeBestandItem> SubstructReservierung(IEnumerable<Data.ChargeBestandItem> bestaende)
        {
            if (!Reservierungen.Any())
                return bestaende;

            foreach (var bestand in bestaende)
            {
                // Matches on article, variant and charge only, so reservations at every place
                // count against this charge.
                var reservierungen = Reservierungen
                    .Where(a => a.Artikelnummer.ToLower() == bestand.Artikel.ToLower()
                        && a.AuspraegungID == bestand.AuspraegungId
                        && a.Charge.ToLower() == bestand.Charge.ToLower());

                if (reservierungen.Any())
                {
                    // Uses the first match's BestandBasis minus the sum of all matches. For
                    // example, 10 minus (3 + 4) caps a stock of 9 at 3.
                    bestand.Bestand = Math.Min(reservierungen.First().BestandBasis - reservierungen.Sum(a => a.MengeBasis ?? 0), bestand.Bestand);
                }
                if (bestand.Bestand <= 0)
                    bestand.Bestand = 0;
            }

            return bestaende.Where(a => a.Bestand > 0).ToList();
        }
    }
}
