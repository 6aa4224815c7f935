/*
 * Groups feedback entries under one BatchId and drives them from a template entry.
 * TemplateRueckmeldung falls back to the first list entry when none was set. The display
 * properties read from it, so they need either a set template or a non-empty list. SetFaBelIds
 * rebuilds the list with one template clone per FA document. SyncWithTemplate then copies end
 * time, end recorder and quantities from the template into each entry.
 */
using belnetor.Extensions.Data;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public class MdeRueckmeldungBatchItem
    {
        public string BatchId { get; set; }

        [Newtonsoft.Json.JsonIgnore]
        public MdeRueckMeldungenItem TemplateRueckmeldung 
        { 
            get
            {
                // The fallback is cached, so later list changes do not move the template until it
                // is set again.
                if (_templateRm == null && Rueckmeldungen.Any())
                    _templateRm = Rueckmeldungen[0];
                return _templateRm;
            }
            set => _templateRm = value; 
        }
        private MdeRueckMeldungenItem _templateRm;


        public List<MdeRueckMeldungenItem> Rueckmeldungen { get; set; } = new List<MdeRueckMeldungenItem>();

        public PpsArbeitsgaengeItem ArbeitsgangItem { get; set; } = null;

        public string Fa => Rueckmeldungen.Count == 1 ? TemplateRueckmeldung.ReferenzBelID.ToString() : "<diverse>";
        public string Arbeitsgang => ArbeitsgangItem != null ? ArbeitsgangItem.Arbeitsgangnummer : TemplateRueckmeldung.Arbeitsplatznummer;
        public string Matchcode => ArbeitsgangItem?.Matchcode;
        public bool IsNew => string.IsNullOrWhiteSpace(TemplateRueckmeldung.BatchId);

        /// <summary>
        /// Erzeugt die Liste der Rückmeldungen in Abhängigkeit von der übergebenen FA-Belegliste.
        /// Die Template-Rückmeldung dient als Vorlage.
        /// </summary>
        /// <param name="faBelege"></param>
        public void SetFaBelIds(List<FaBelegZeitItem> faBelege)
        {
            List<MdeRueckMeldungenItem> list = new List<MdeRueckMeldungenItem>();
            foreach (int belId in faBelege.Select(a => a.BelId))
            {
                //does faBel already have a RM?
                MdeRueckMeldungenItem rm = Rueckmeldungen.Find(a => a.ReferenzBelID == belId);
                long rmId = 0;
                if (rm != null) rmId = rm.MdeRueckMeldungID;

                // Each entry is built from the template, and only a matching old entry's positive
                // id survives. An old entry with id 57 for BelId 12 gives a clone with id 57; an
                // unmatched BelId gets 0.
                rm = TemplateRueckmeldung.Clone();
                rm.MdeRueckMeldungID = 0;
                if (rmId > 0) rm.MdeRueckMeldungID = rmId;

                rm.ReferenzBelID = belId;
                list.Add(rm);
            }

            Rueckmeldungen = list;
        }

        /// <summary>
        /// Synnchronisiert globale ZeitEnde, MengeGut, Menge, Mde-Erfasser 
        /// </summary>
        public void SyncWithTemplate()
        {
            foreach (var rm in Rueckmeldungen)
            {
                rm.DatumZeitEnde = TemplateRueckmeldung.DatumZeitEnde;
                rm.MdeErfasserEnde = TemplateRueckmeldung.MdeErfasserEnde;
                rm.Menge = TemplateRueckmeldung.Menge;
                rm.MengeGut = TemplateRueckmeldung.MengeGut;
            }

            // With an empty list, the template object itself becomes the only entry.
            if (!Rueckmeldungen.Any())
                Rueckmeldungen.Add(TemplateRueckmeldung);
        }
    }
}
