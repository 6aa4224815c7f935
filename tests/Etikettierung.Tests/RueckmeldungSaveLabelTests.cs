using System.IO;
using belnetor.Sage100.Wawi.Etikettierung.GARRITIX;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Xunit;

namespace Etikettierung.Tests
{
    public class RueckmeldungSaveLabelTests
    {
        // ETI-06 through the feedback engine (188): the engine fires FKMeld_BeforeSave, which 061's handler is not set up
        // for, and FKMeld_AfterSave (99), which prints one label a piece: 3 pieces onto bin PR-01.
        [Fact]
        public void FertigmeldungSave_PrintsLabelsOfList99()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("vpps10.sql", "eti-pps.sql");
            GarritixDefinitionManager.Clear();
            GarritixDefinitionManager.Register(new GarritixHandler());
            try
            {
                var rm = new Rueckmeldung();
                rm.Init(man);
                rm.RueckmeldungTyp = 6;
                rm.BelegHandle = 1001;
                rm.Artikelnummer = "P-100";
                rm.Menge = 3;
                rm.Lagerplaetze = new LagerPositionCollection { new LagerPosition { PlatzHandle = 2, Menge = 3, MengeBasis = 3 } };
                Assert.True(rm.Save(true, true, false), rm.Errors.GetDescriptionSummary());
                Assert.Equal(3, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE Artikelnummer = 'P-100' AND IstGedruckt = -1"));
                Assert.Contains("Report: FA-Fertigetikett", File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(dir, "print")))));
            }
            finally { GarritixDefinitionManager.Clear(); }
        }
    }
}
