using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data.FromVbNet;

/// <summary>
/// Batch analyses across batches (the macro AnalysenMerkmaleVererben of 089).
/// </summary>
public static class ChargenAnalysenDataProvider
{
    /// <summary>
    /// The batch takes over the analyses of the batches used to make it (dalnoViaWareneinsatz) whose characteristic is
    /// marked inheritable (Vererbbar) on the used article, with their values, unless it already has an analysis of that
    /// characteristic; each copy names its source in UrsprungsAnalysenID.
    /// </summary>
    public static void AnalysenMerkmaleVererben(Mandant man, string artikel, int auspraegungId, string charge)
    {
        var conn = man.MainDevice.RealConnection();
        var trans = man.MainDevice.RealTransaction();
        var vorhanden = ChargeAnalyseData.GetList(conn, trans, man.Id, artikel, auspraegungId, charge).Select(a => a.MerkmalID).ToList();
        var quellen = conn.Query<(string Artikel, string Charge)>(
            "SELECT DISTINCT WEArtikelnummer, WECharge FROM dalnoViaWareneinsatz WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND Charge = @Charge",
            new { Mandant = man.Id, Artikelnummer = artikel, Charge = charge }, trans).ToList();
        foreach (var quelle in quellen)
        {
            var vererbbar = conn.Query<int>(
                "SELECT MerkmalID FROM abaArtikelAnalysenMerkmale WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND Vererbbar = -1",
                new { Mandant = man.Id, Artikelnummer = quelle.Artikel }, trans).ToList();
            var analysen = conn.Query<ChargeAnalyseItem>(
                "SELECT * FROM dalnoViaAnalysen WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND Charge = @Charge ORDER BY AnalysenID",
                new { Mandant = man.Id, Artikelnummer = quelle.Artikel, Charge = quelle.Charge }, trans).ToList();
            foreach (var ana in analysen.Where(a => vererbbar.Contains(a.MerkmalID) && !vorhanden.Contains(a.MerkmalID)))
            {
                ana.UrsprungsAnalysenID = ana.AnalysenID;
                ana.AnalysenID = 0;
                ana.Artikelnummer = artikel;
                ana.AuspraegungID = auspraegungId;
                ana.Charge = charge;
                ana.Timestamp = null;
                ChargeAnalyseData.Insert(conn, trans, ana);
                vorhanden.Add(ana.MerkmalID);
            }
        }
    }
}
