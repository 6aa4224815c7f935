using System.IO;
using belnetor.Sage100.Wawi.Etikettierung.GARRITIX;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Xunit;

namespace Etikettierung.Tests
{
    public class RueckmeldungSaveLabelTests
    {
        // A completion feedback (type 6) of FA 1001 for P-100 onto the given bins, saved by the feedback engine (188) with
        // 061's handler registered.
        private static Mandant SaveFertigmeldung(decimal menge, params LagerPosition[] plaetze)
        {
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
                rm.Menge = menge;
                rm.Lagerplaetze = new LagerPositionCollection();
                foreach (var platz in plaetze) rm.Lagerplaetze.Add(platz);
                Assert.True(rm.Save(true, true, false), rm.Errors.GetDescriptionSummary());
                return man;
            }
            finally { GarritixDefinitionManager.Clear(); }
        }

        // ETI-06 through the feedback engine (188): the engine fires FKMeld_BeforeSave, which 061's handler is not set up
        // for, and FKMeld_AfterSave (99), which prints one label a piece: 3 pieces onto bin PR-01.
        [Fact]
        public void FertigmeldungSave_PrintsLabelsOfList99()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = SaveFertigmeldung(3, new LagerPosition { PlatzHandle = 2, Menge = 3, MengeBasis = 3 });
            Assert.Equal(3, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE Artikelnummer = 'P-100' AND IstGedruckt = -1"));
            Assert.Contains("Report: FA-Fertigetikett", File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(dir, "print")))));
        }

        // ETI-06: a feedback of 5 pieces split over two bins (2 onto PR-01, 3 onto HL-01) gets one label a piece of each
        // bin's own quantity: 5 labels.
        [Fact]
        public void FertigmeldungSave_TwoBins_LabelsPerBinQuantity()
        {
            EtiDatabase.NewOutputFolder();
            var man = SaveFertigmeldung(5, new LagerPosition { PlatzHandle = 2, Menge = 2, MengeBasis = 2 }, new LagerPosition { PlatzHandle = 1, Menge = 3, MengeBasis = 3 });
            Assert.Equal(5, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE Artikelnummer = 'P-100'"));
        }
    }
}
