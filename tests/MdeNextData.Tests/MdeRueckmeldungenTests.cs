/*
 * Tests how a feedback batch is filled with one entry for each production order while an existing
 * entry keeps its stored id.
 */
using belnetor.MdeNext.Data;

namespace MdeNextData.Tests;

public class MdeRueckmeldungenTests
{
    [Fact]
    public void SetFaBelIds_GivesEveryOrderAnEntry_KeepingTheIdOfAnExistingOne()
    {
        var batch = new MdeRueckmeldungBatchItem { Rueckmeldungen = { new MdeRueckMeldungenItem { MdeRueckMeldungID = 42, ReferenzBelID = 1 } } };

        batch.SetFaBelIds(new List<FaBelegZeitItem> { new() { BelId = 1 }, new() { BelId = 2 } });

        // Order 1 keeps its entry with id 42, and order 2 gets a new entry with id 0.
        Assert.Equal(new[] { (1, 42L), (2, 0L) }, batch.Rueckmeldungen.Select(r => (r.ReferenzBelID, r.MdeRueckMeldungID)));
    }
}
