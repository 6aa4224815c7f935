/*
 * Holds one production order header row, with display strings built from its own fields and
 * optional attached lists of positions and feedback entries. The formatted quantity getters use
 * DezimalstellenLager as the decimal count in a standard "N" format string. MengeBasisSuggestions
 * is created on first read, and the same instance is returned after that.
 * GetRunningZeitRueckmeldung searches MdeRueckmeldungen, which stays null until a caller fills it.
 */
using belnetor.Extensions.Data;
using System;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    public class FaBelegItem
    {
        private MengeSuggestion _mengeBasisSuggested;
        public short Mandant { get; set; }
        public int BelId { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Matchcode { get; set; }
        public string Projektnummer { get; set; }
        public decimal Fertigungmenge { get; set; }
        public decimal Istmenge { get; set; }
        public string Lagermengeneinheit { get; set; }
        public short DezimalstellenLager { get; set; }
        public short IstBeendet { get; set; }
        public short IstEingelastet { get; set; }
        public int PlatzID { get; set; }
        public string Memo { get; set; }

        [SqlIgnoreProperty]
        public string ArtikelnummerMatchcodeShow {
            get { return Artikelnummer + " • " + Matchcode; }
        }

        [SqlIgnoreProperty]
        public string FertigungsMengeShow {
            // With DezimalstellenLager 2, Fertigungmenge 12.5 and unit "kg", this yields "12.50
            // kg". Grouping and decimal separators follow the current culture.
            get { return Fertigungmenge.ToString($"N{DezimalstellenLager}") + " " + Lagermengeneinheit; }
        }

        public DateTime? Sollstarttermin { get; set; }
        [SqlIgnoreProperty]
        public LagerplaetzeItem LagerplatzItem { get; set; }

        [SqlIgnoreProperty]
        public string SollMengeFormated
        {
            get
            {
                return Fertigungmenge.ToString($"N{DezimalstellenLager}") ?? "";
            }
        }

        [SqlIgnoreProperty]
        public List<FaBelegPositionItem> Positions { get; set; }

        [SqlIgnoreProperty]
        public List<MdeRueckMeldungenItem> MdeRueckmeldungen { get; set; }

        [SqlIgnoreProperty]
        public MengeSuggestion MengeBasisSuggestions
        {
            get
            {
                if (_mengeBasisSuggested == null)
                {
                    _mengeBasisSuggested = new MengeSuggestion();
                }
                return _mengeBasisSuggested;
            }
        }

        public MdeRueckMeldungenItem GetRunningZeitRueckmeldung()
        {
            if (MdeRueckmeldungen == null) return null;
            
            // Find returns the first entry whose IsRunning is true, or null if there is none, so a
            // second running entry is never returned.
            return MdeRueckmeldungen.Find(r=> r.IsRunning);
        }
    }
}
