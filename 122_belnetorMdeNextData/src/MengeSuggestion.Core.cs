/*
 * Holds one optional quantity per suggestion mode and remembers a chosen mode along with the value
 * it had when chosen. The calculated current quantity uses that captured value, so later Add calls
 * don't affect it until SetCurrentSuggestion runs again.
 */
using belnetor.Extensions.Data.FromSage;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public class MengeSuggestion : Dictionary<MengeVorschlagMode, decimal?>
    {
        /// <summary>
        /// Overwrites an existing key instead of throwing. Because it hides the base method, this
        /// only applies when called through a MengeSuggestion reference.
        /// </summary>
        public new void Add(MengeVorschlagMode key, decimal? value)
        {
            if (ContainsKey(key))
            {
                this[key] = value;
            }
            else
            {
                base.Add(key, value);
            }
        }

        public void SetCurrentSuggestion(MengeVorschlagMode mode)
        {
            CurrentSuggestionMengeMode = mode;
            CurrentSuggestionMengeBasis = GetSuggestion(mode);
        }

        public MengeVorschlagMode CurrentSuggestionMengeMode { get; private set; }
        public decimal? CurrentSuggestionMengeBasis { get; private set; }
        public decimal? CurrentSuggestionMenge(MengenCalculator mengenCalculator, ArtikelMengenart? mengeArt)
        {
            // A missing basis is treated as 0, and a missing mengeArt becomes the enum's default.
            return mengenCalculator.GetMenge(CurrentSuggestionMengeBasis ?? 0, mengeArt ?? default(ArtikelMengenart), false);
        }

        /// <summary>
        /// Null entries are skipped, and the result is null when there are no values or all are
        /// null.
        /// </summary>
        public decimal? Max() => Values.Max((a) => a);

        public decimal? GetSuggestion(MengeVorschlagMode source)
        {
            if (ContainsKey(source))
            {
                return this[source];
            }
            return null;
        }
    }
}
