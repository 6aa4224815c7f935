/*
 * Tests the data-layer helpers directly against a throwaway database from Database. Rows are
 * seeded with Dapper's Execute, then the stock, storage-place, cache, split-article and
 * document-position helpers are called. Each test opens its own Database and connection, so seeded
 * rows stay within that test. The last test uses no database and works only on in-memory position
 * objects.
 */
using belnetor.MdeNext.Data;
using Dapper;

namespace MdeNextData.Tests;

public class StockAndPositionTests
{
    [Fact]
    public void Batch_stock_counts_only_the_requested_variant_and_an_exact_place_id_is_the_only_hit()
    {
        using var db = new Database();
        using var conn = db.Open();
        // The schema has the optional pallet tables, so batches are kept per variant (HasRvb).
        DatabaseState.Init(conn);
        // Both batch rows have charge C1 but different variants, 1 and 2, and only variant 1 has
        // stock. Assert.Single below fails if the variant-2 row is also returned.
        conn.Execute(@"insert into ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge) values (1, 'A-1', 1, 'C1'), (1, 'A-1', 2, 'C1')");
        conn.Execute(@"insert into ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand)
                       values (1, 1, 12, 'A-1', 1, 'C1', 5)");
        // Place 12 is named P-12 and place 5 is named A12, so a text match on 12 would hit both.
        // Only PlatzID 12 may come back.
        conn.Execute(@"insert into ELBELORLagerplaetze (Mandant, PlatzID, Lagerkennung, Kurzbezeichnung) values (1, 12, 'L1', 'P-12'), (1, 5, 'L1', 'A12')");

        var stock = ChargeBestandData.GetChargeBestand(conn, null, 1, 0, "A-1", 1, new[] { "C1" }).ToList();
        var places = LagerplatzData.Search(conn, null, 1, new SearchParameters { Search = "12" });

        Assert.Equal(5m, Assert.Single(stock).Bestand);
        // TotalItems is checked along with the single item, so a count that also included place 5
        // fails the test.
        Assert.Equal((1, 12), (places.TotalItems, Assert.Single(places.Items).PlatzID));
    }

    [Fact]
    public void Bin_stock_asked_in_the_sales_unit_keeps_base_quantities()
    {
        using var db = new Database();
        using var conn = db.Open();
        // The article has a conversion factor UmrechnungsfaktorVK of 12. The quantities asked for
        // in the sales unit must still come back as base quantities.
        conn.Execute("insert into ELBELORArtikel (Mandant, Artikelnummer, UmrechnungsfaktorVK) values (1, 'K-12', 12)");
        conn.Execute(@"insert into ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand)
                       values (1, 1, 12, 'K-12', 0, null, 24), (1, 2, 12, 'K-12', 0, 'C1', 12)");

        var stock = ArtikelBestandData.GetArtikelLagerplatzBestand(conn, null, 1, 12, "K-12", 0, 1);

        // The unbatched 24 plus 12 of batch C1 gives MengeBasis 36. The batch is looked up as
        // lower-case "c1" although it is stored as "C1", so the Chargen keys must match regardless
        // of case.
        Assert.Equal((36m, 12m), (stock.MengeBasis, stock.Chargen["c1"].Menge));
    }

    [Fact]
    public void Storage_place_cache_of_a_second_client_holds_that_clients_places()
    {
        using var db = new Database();
        using var conn = db.Open();
        conn.Execute("insert into ELBELORLagerorte (Mandant, Lagerkennung, Aktiv) values (1, 'L1', -1), (2, 'L2', -1)");
        conn.Execute("insert into ELBELORLagerplaetze (Mandant, PlatzID, Lagerkennung, Kurzbezeichnung) values (1, 1, 'L1', 'M1'), (2, 2, 'L2', 'M2')");

        // The first call fills the cache for client 1. The call for client 2 must return that
        // client's places, not the cached client-1 content.
        LagerplatzDataCache.Instance(conn, null, 1);
        var second = LagerplatzDataCache.Instance(conn, null, 2);

        Assert.Equal("M2", Assert.Single(second.Lagerplaetze).Kurzbezeichnung);
        // Asking for client 1 again after client 2 must still give M1. This shows the client-2
        // call did not replace client 1's places.
        Assert.Equal("M1", Assert.Single(LagerplatzDataCache.Instance(conn, null, 1).Search(new SearchParameters()).Items).Kurzbezeichnung);
    }

    [Fact]
    public void Split_targets_get_only_their_own_variant()
    {
        using var db = new Database();
        using var conn = db.Open();
        // Source S, variant 0, splits into T1 variant 1 and T2 variant 2, while both targets have
        // both variants. The expected pairs T1:1 and T2:2 show that each target keeps only its own
        // split variant.
        conn.Execute(@"insert into ELBELORPpsArtikelSplit (Mandant, ArtikelnummerQuelle, AuspraegungIDQuelle, SplitIndex, ArtikelnummerSplit, AuspraegungIDSplit)
                       values (1, 'S', 0, 1, 'T1', 1), (1, 'S', 0, 2, 'T2', 2)");
        conn.Execute(@"insert into ELBELORArtikel (Mandant, Artikelnummer) values (1, 'T1'), (1, 'T2')");
        conn.Execute(@"insert into ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID) values (1, 'T1', 1), (1, 'T1', 2), (1, 'T2', 1), (1, 'T2', 2)");
        conn.Execute(@"insert into ELBELORVariantenAnzeigeTexte (Mandant, AuspraegungID) values (1, 1), (1, 2)");

        // The ordering by Artikelnummer gives the fixed sequence that the pair comparison below
        // needs.
        var targets = ArtikelData.GetSplitArtikeln(conn, null, 1, "S", 0)!.OrderBy(a => a.Artikelnummer);

        Assert.Equal(new[] { "T1:1", "T2:2" }, targets.SelectMany(a => a.Varianten.Select(v => a.Artikelnummer + ":" + v.AuspraegungID)));
    }

    [Fact]
    public void Failed_capture_is_an_error_and_a_batch_row_shows_its_batch_and_a_clone_owns_its_references()
    {
        var pos = new MdeBelegPosition { Artikelnummer = "A-1" };
        // Parent points back at the original pos. The Assert.Same on the clone therefore checks
        // that Clone(true) points the copied reference at the clone.
        pos.Referenzen.Add(new MdeBelegPositionReferenz { Parent = pos, Chargen = { new MdeBelegPositionReferenzCh { Charge = "C-7" } } });
        var clone = pos.Clone(true);

        // Status 1 together with IstVerarbeitet 0 is the combination expected to read as
        // BelegStatus.Error.
        Assert.Equal(BelegStatus.Error, new MdeBelegInfoItem { Status = 1, IstVerarbeitet = 0 }.BelegStatus);
        Assert.Equal("C-7", MdeBelegPositionInfoItem.FromMdeBelegPosition(pos).Single().ChargeSerienBezeichnung);
        Assert.Same(clone, clone.Referenzen[0].Parent);
    }
}
