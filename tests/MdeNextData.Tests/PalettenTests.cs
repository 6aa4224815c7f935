/*
 * Tests the pallet stock query against a database built by Database. It checks that joining
 * carriers and positions does not repeat a pallet.
 */
using belnetor.MdeNext.Data;
using Dapper;

namespace MdeNextData.Tests;

public class PalettenTests
{
    [Fact]
    public void PalettenBestand_PalletWithTwoMatchingPositions_IsReturnedOnceWithOneCarrier()
    {
        using var db = new Database();
        using var conn = db.Open();
        // Bin 3 on storage location L1 is where the pallet is kept in stock.
        conn.Execute("insert into ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung) values (3, 1, 'L1')");
        conn.Execute("insert into abaPaletten (Mandant, Versandeinheit, Belegjahr, LagerplatzID, IstInBestand) values (1, 10, 2025, 3, -1)");
        conn.Execute("insert into abaPalettenLadungstraeger (Mandant, Versandeinheit, BelegJahr, Typ, Ladungstraeger) values (1, 10, 2025, 0, 'EP')");
        conn.Execute(@"insert into abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, MengeBasis)
                       values (1, 10, 2025, 1, 'A-1', 0, 2), (1, 10, 2025, 2, 'A-1', 0, 4)");

        // Pallet 10 has one carrier and two positions of A-1, so a flat join would give two rows.
        // The result must still hold the pallet once, with one carrier and both positions.
        var pal = Assert.Single(PalettenBestandData.GetPalettenBestandFlat(conn, null, 1, "A-1", 0, 3));
        Assert.Single(pal.Ladungstraegern);
        Assert.Equal(2, pal.Positionen.Count);
    }
}
