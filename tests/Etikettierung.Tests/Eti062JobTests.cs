using System;
using belnetor.Mde;
using Renlarex.OfficeLine.Shared;
using Xunit;

namespace Etikettierung.Tests
{
    /// <summary>The MDE label job of 062 on data/mde-seed.sql (the goods receipt MDE01/7/2612180001, type WE).</summary>
    public class Eti062JobTests
    {
        // ETI-08: 062's MdeBuildDummy (GTIN creation and label print for a processed MDE document) run as the MDE
        // processing runs a builder (Initialize, Prepare, Execute, Print): it stops at the licence of
        // "mobile Datenerfassung" (the licence library refuses) before labels are prepared; no GTIN, no label job.
        [Fact]
        public void MdeLabelBuilder_StopsAtLicence()
        {
            var man = EtiDatabase.Open("mde-seed.sql");
            EtiDatabase.Scalar(man, "UPDATE abaMdeBelegarten SET Command = 'CreateEanIfNotExists:=1;CreateEtikettMode:=3' WHERE Kennzeichen = 'WE'");
            var beleg = MdeBelegeData.Get(man.MainDevice.RealConnection, null, 1, 7, "MDE01", 2612180001, TableMode.Standard);
            var builder = new belnetor.Sage100.Wawi.Etikettierung.Mde.Builders.MdeBuildDummy();
            builder.Initialize(man, 2026, beleg, new ApplicationStateInfo(), true);
            builder.Prepare();
            builder.Execute();
            builder.Print();

            Assert.Contains("mobile Datenerfassung", builder.Errors.GetDescriptionSummary());
            Assert.Contains("keine Lizenz", builder.Errors.GetDescriptionSummary());
            Assert.Equal(0, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten"));
            Assert.Equal(0, EtiDatabase.Count(man, "SELECT COUNT(*) FROM ELBELORArtikelVarianten WHERE Artikelnummer = 'A-100' AND COALESCE(EANNummer, '') <> ''"));
            Assert.Equal(0, EtiDatabase.Count(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612180001"));
        }
    }
}
