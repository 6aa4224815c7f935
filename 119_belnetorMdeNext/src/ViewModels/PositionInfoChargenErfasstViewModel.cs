/*
 * Two view models list the serial numbers or batches recorded for a document position and turn
 * them into display items that carry colli information. Each two-argument constructor gathers the
 * Serien or Chargen of every entry in Referenzen with SelectMany. The conversion methods then
 * search the colli of all references and match them to each entry by serial number or batch,
 * ignoring case through ToLower. The parameterless constructors leave MdeBelegPosition null, so
 * the conversion methods need an instance built with the two-argument constructor.
 */
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.ViewModels
{
    class PositionInfoSeriennummernErfasstViewModel : MdeBaseViewModel
    {
        public Data.MdeBelegPosition MdeBelegPosition { get; }

        /// <summary>
        /// True when the constructor added no serial numbers, which includes every instance made
        /// with the parameterless constructor.
        /// </summary>
        public bool NoData => !Seriennummern.Any();

        public List<Data.MdeBelegPositionReferenzSn> Seriennummern { get; } = new List<Data.MdeBelegPositionReferenzSn>();

        public PositionInfoSeriennummernErfasstViewModel()
        {
        }
        
        public PositionInfoSeriennummernErfasstViewModel(Xamarin.Forms.INavigation navigation, Data.MdeBelegPosition mdeBelegPosition)
        {
            Navigation = navigation;
            MdeBelegPosition = mdeBelegPosition;

            // Serial numbers from all references are joined in reference order, and the same
            // serial number found in two references is kept twice.
            Seriennummern.AddRange(MdeBelegPosition.Referenzen.SelectMany(a => a.Serien).ToList());
        }

        internal List<ArtikelInfoSeriennummernErfasst> ToArtikelInfoSeriennumernErfasst()
        {
            var seriennummernErfasst = new List<ArtikelInfoSeriennummernErfasst>();

            // For each serial number, ColliAnzahl counts the colli across all references whose
            // serial number matches ignoring case, so "AB1" and "ab1" count as the same.
            Seriennummern.ForEach(_ => seriennummernErfasst.Add(new ArtikelInfoSeriennummernErfasst(_)
            {
                ColliAnzahl = MdeBelegPosition.Referenzen.SelectMany(r => r.Collies)
                .Where(c => c.Seriennummer.ToLower() == _.Seriennummer.ToLower()).Count()
            }));

            return seriennummernErfasst;
        }
    }

    class PositionInfoChargenErfasstViewModel : MdeBaseViewModel
    {
        public Data.MdeBelegPosition MdeBelegPosition { get; }

        public bool NoData => !Chargen.Any();

        public List<Data.MdeBelegPositionReferenzCh> Chargen { get; } = new List<Data.MdeBelegPositionReferenzCh>();

        public PositionInfoChargenErfasstViewModel()
        {
        }
        
        public PositionInfoChargenErfasstViewModel(Xamarin.Forms.INavigation navigation, Data.MdeBelegPosition mdeBelegPosition)
        {
            Navigation = navigation;
            MdeBelegPosition = mdeBelegPosition;

            Chargen.AddRange(MdeBelegPosition.Referenzen.SelectMany(a => a.Chargen).ToList());
        }

        internal List<ArtikelInfoChargenErfasst> ToArtikelInfoChargenErfasst()
        {
            var chargenErfasst = new List<ArtikelInfoChargenErfasst>();

            // Batches whose Menge is null or zero are dropped, because GetValueOrDefault turns
            // null into 0. Each remaining batch takes its decimal places from MengeBasisNKS, with
            // null giving 0, and takes the position's base unit.
            Chargen.Where(a => a.Menge.GetValueOrDefault() != 0).ToList().ForEach(a => chargenErfasst.Add(new ArtikelInfoChargenErfasst(a)
            {
                Dezimalstellen = MdeBelegPosition.MengeBasisNKS.GetValueOrDefault(),
                Mengeneinheit = MdeBelegPosition.MengeBasiseinheit
            }));

            foreach(var ch in chargenErfasst)
            {
                // The query is deferred, so Any, Count and Sum below each run through all colli of
                // all references again.
                var bezColli = MdeBelegPosition.Referenzen.SelectMany(r => r.Collies)
                .Where(c => c.Charge.ToLower() == ch.Charge.ToLower());
                // A batch with no matching colli keeps whatever Colli value
                // ArtikelInfoChargenErfasst gave it.
                if (!bezColli.Any())
                    continue;

                // Two colli of 12.5 and 7.25 give "2 (19.750 kg)" in en-US, and the group and
                // decimal separators follow the current culture.
                ch.Colli = $"{bezColli.Count()} ({bezColli.Sum(a => a.Menge.GetValueOrDefault()).ToString("N3")} kg)";
            }

            return chargenErfasst;
        }
    }
}
