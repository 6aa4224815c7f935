// ArtikelBestandCollection (defined nowhere in the first commit; its callers in 101/102/128 use it as the stock rows of
// one article, keyed by Artikelbestand.CollectionKey: Contains(key), Merge, Clone, AddRange, ToIncreasingList).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand
{
    public class ArtikelBestandCollection : KeyedCollection<string, Artikelbestand>
    {
        protected override string GetKeyForItem(Artikelbestand item) => item.CollectionKey;

        public void AddRange(IEnumerable<Artikelbestand> items)
        {
            foreach (var item in items) Add(item);
        }

        /// <summary>Copy with copied rows.</summary>
        public ArtikelBestandCollection Clone()
        {
            var res = new ArtikelBestandCollection();
            res.AddRange(this.Select(x => x.Clone()));
            return res;
        }

        /// <summary>Rows of the same key add their figures; other rows are added as copies.</summary>
        public void Merge(IEnumerable<Artikelbestand> items)
        {
            foreach (var item in items)
                if (Contains(item.CollectionKey)) this[item.CollectionKey].Merge(item);
                else Add(item.Clone());
        }

        /// <summary>What can be promised on the date: the least available stock from the row in force on the date (the
        /// last one dated on or before it, else the first) to the end (0 without rows).</summary>
        public decimal GetAvailableBestand(DateTime datum) => From(datum).Select(x => x.AvailableBestand).DefaultIfEmpty(0).Min();

        /// <summary>What can be produced on the date, taken the same way as GetAvailableBestand.</summary>
        /// <summary>The quantity available from <paramref name="datum"/> on (whether one batch must hold it is the batch manager's matter).</summary>
        public decimal VerfuegbarMenge(DateTime datum, bool oneChargePossible) => GetAvailableBestand(datum);
        public bool IsVerfuegbar(decimal menge, DateTime datum, bool oneChargePossible) => VerfuegbarMenge(datum, oneChargePossible) >= menge;

        public decimal GetProducibleMenge(DateTime datum) => From(datum).Select(x => x.ProducibleBestand).DefaultIfEmpty(0).Min();

        /// <summary>A receipt from the date on: every row from the date on holds the quantity more.</summary>
        public void PushAvailableBestand(string artikelnummer, int auspraegungId, decimal menge, DateTime datum)
        {
            foreach (var row in Effect(artikelnummer, auspraegungId, datum)) row.AvailableBestand += menge;
        }

        public void PullAvailableBestand(decimal menge, DateTime datum)
        {
            foreach (var row in Effect(null, 0, datum)) row.AvailableBestand -= menge;
        }

        public void PushProducibleMenge(string artikelnummer, int auspraegungId, decimal menge, DateTime datum)
        {
            foreach (var row in Effect(artikelnummer, auspraegungId, datum)) row.ProducibleBestand += menge;
        }

        public void PullProducibleMenge(decimal menge, DateTime datum)
        {
            foreach (var row in Effect(null, 0, datum)) row.ProducibleBestand -= menge;
        }

        /// <summary>An issue: taken from the available stock as far as it reaches, the rest from what can be produced.</summary>
        public void PullMenge(decimal menge, DateTime datum)
        {
            var available = Math.Max(0, Math.Min(menge, GetAvailableBestand(datum)));
            PullAvailableBestand(available, datum);
            if (menge > available) PullProducibleMenge(menge - available, datum);
        }

        /// <summary>No stock counts (orders produced for one customer only).</summary>
        public void ResetAvailableBestand()
        {
            foreach (var row in this) row.AvailableBestand = 0;
        }

        /// <summary>The rows moved later by the working days (Monday to Friday) that production takes: component stock
        /// on a date is a product on the date shifted.</summary>
        public ArtikelBestandCollection ShiftWorkingDays(System.Data.IDbConnection connection, System.Data.IDbTransaction transaction, short mandant, int days)
        {
            var res = new ArtikelBestandCollection();
            foreach (var row in this.OrderBy(x => x.Datum))
            {
                var clone = row.Clone();
                for (int i = 0; i < days; )
                {
                    clone.Datum = clone.Datum.AddDays(1);
                    if (clone.Datum.DayOfWeek != DayOfWeek.Saturday && clone.Datum.DayOfWeek != DayOfWeek.Sunday) i++;
                }
                if (!res.Contains(clone.CollectionKey)) res.Add(clone);
            }
            return res;
        }

        private IEnumerable<Artikelbestand> From(DateTime datum)
        {
            var rows = this.OrderBy(x => x.Datum).ToList();
            int start = rows.FindLastIndex(x => x.Datum <= datum);
            return rows.Skip(Math.Max(start, 0));
        }

        /// <summary>The rows from the date on, with a row of its own on the date (a copy of the row in force then).</summary>
        private List<Artikelbestand> Effect(string artikelnummer, int auspraegungId, DateTime datum)
        {
            datum = datum.Date;
            var before = this.Where(x => x.Datum <= datum).OrderBy(x => x.Datum).LastOrDefault();
            var template = before ?? this.OrderBy(x => x.Datum).FirstOrDefault();
            if (template == null && artikelnummer == null) return new List<Artikelbestand>();
            if (before == null || before.Datum != datum)
            {
                var row = template?.Clone() ?? new Artikelbestand { Artikelnummer = artikelnummer, AuspraegungId = auspraegungId };
                if (before == null) { row.AvailableBestand = 0; row.AvailableBestandLoaded = 0; row.ProducibleBestand = 0; }
                row.Datum = datum;
                row.LastWirkung = 0;
                if (!Contains(row.CollectionKey)) Add(row);
            }
            return this.Where(x => x.Datum >= datum).ToList();
        }

        /// <summary>Rows in date order whose available stock never falls later on: what is available on a date is
        /// the least of it and every later date (stock needed later cannot be promised earlier).</summary>
        public ArtikelBestandCollection ToIncreasingList()
        {
            var rows = this.OrderBy(x => x.Datum).Select(x => x.Clone()).ToList();
            decimal min = decimal.MaxValue;
            for (int i = rows.Count - 1; i >= 0; i--)
            {
                min = Math.Min(min, rows[i].AvailableBestand);
                rows[i].AvailableBestand = min;
            }
            var res = new ArtikelBestandCollection();
            res.AddRange(rows);
            return res;
        }
    }
}
