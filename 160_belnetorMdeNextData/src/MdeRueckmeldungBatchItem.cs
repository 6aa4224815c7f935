/*
 * Groups the feedback entries of one batch and treats one of them as a template for the rest. The
 * template is taken lazily from the first entry unless set explicitly, and Fa, Arbeitsgang and
 * IsNew read from it. SetFaBelIds rebuilds the list with one template copy per order, and
 * SyncWithTemplate pushes the template's end time, recorder and quantities into every entry.
 */
using System.Text.Json.Serialization;

namespace belnetor.MdeNext.Data;
public class MdeRueckmeldungBatchItem
{
    private MdeRueckMeldungenItem? _templateRm = null;

    [JsonIgnore]
    public MdeRueckMeldungenItem? TemplateRueckmeldung 
    {
        get
        {
            // Cached on first read, so later changes to Rueckmeldungen do not replace it until
            // null is assigned through the setter.
            if (_templateRm == null && Rueckmeldungen.Any())
                _templateRm = Rueckmeldungen.First();

            return _templateRm;
        }
        set
        {
            _templateRm = value;
        }
    }

    public PpsArbeitsgaengeItem? ArbeitsgangItem { get; set; }
    public string BatchId { get; set; } = "";
    public List<MdeRueckMeldungenItem> Rueckmeldungen { get; set; } = new();
    public string? Fa
    {
        get
        {
            // With more than one entry no single order number applies; with no entry and no
            // template the result is null.
            if (Rueckmeldungen.Count > 1) return "<diverse>";
            return TemplateRueckmeldung?.ReferenzBelID.ToString();
        }
    }

    public string? Arbeitsgang
    {
        get
        {
            if (ArbeitsgangItem == null)
            {
                return TemplateRueckmeldung?.Arbeitsplatznummer;
            }

            return ArbeitsgangItem.Arbeitsgangnummer;
        }
    }

    public string? Matchcode
    {
        get
        {
            return ArbeitsgangItem?.Matchcode;
        }
    }

    public bool IsNew
    {
        get
        {
            // True when there is no template or when its BatchId is null, empty or whitespace.
            return string.IsNullOrWhiteSpace(TemplateRueckmeldung?.BatchId);
        }
    }

    public void SetFaBelIds(List<FaBelegZeitItem> faBelege)
    {
        // Without a template nothing is added, so the list ends up empty whatever orders are
        // passed in.
        List<MdeRueckMeldungenItem> newRueckmeldungen = new ();

        foreach (var item in faBelege)
        {
            var rm = Rueckmeldungen.FirstOrDefault(a => a.ReferenzBelID == item.BelId);

            long id = 0;
            // Every order gets a copy of the template; an existing entry only contributes its
            // database ID.
            if (TemplateRueckmeldung != null)
            {
                id = rm?.MdeRueckMeldungID ?? 0;
                rm = TemplateRueckmeldung.Clone();
                rm.MdeRueckMeldungID = 0;

                if (id > 0)
                {
                    rm.MdeRueckMeldungID = id;
                }

                rm.ReferenzBelID = item.BelId;
                newRueckmeldungen.Add(rm);
            }
        }

        // The cached template stays the same object, even though the new list holds only copies of
        // it.
        Rueckmeldungen = newRueckmeldungen;
    }

    /// <summary>
    /// Kopiert die Values aus TemplateRueckmeldung in alle anderen Rueckmeldungen.
    /// </summary>
    public void SyncWithTemplate()
    {
        if (TemplateRueckmeldung == null)
            return;

        foreach (var item in Rueckmeldungen)
        {
            item.DatumZeitEnde = TemplateRueckmeldung.DatumZeitEnde;
            item.MdeErfasserEnde = TemplateRueckmeldung.MdeErfasserEnde;
            item.Menge = TemplateRueckmeldung.Menge;
            item.MengeGut = TemplateRueckmeldung.MengeGut;
        }

        // With an empty list, the template itself becomes the only entry.
        if (!Rueckmeldungen.Any())
            Rueckmeldungen.Add(TemplateRueckmeldung);
    }
}
