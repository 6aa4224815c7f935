/*
 * Checks the rules under the label jobs directly rather than through macros: which events the
 * Garritix handler answers, printing on production feedback, EAN check digits, label-count
 * arithmetic, the background job's semaphore, and RFID writes with no tag or too many tags.
 * Printing is observed as files in the "print" subfolder of the folder from
 * EtiDatabase.NewOutputFolder. Queued labels are observed as rows in abaDruckEtiketten.
 */
using System;
using System.IO;
using belnetor.Sage100.Etikettierung.Jobs;
using belnetor.Sage100.Wawi.Etikettierung;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.Wawi.Etikettierung.GARRITIX;
using belnetor.Sage100.Wawi.Etikettierung.RFID;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using RenlarexHost;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace Etikettierung.Tests
{
    /// <summary>The rules and error paths the label jobs rest on.</summary>
    public class EtikettierungRuleTests
    {
        /// <summary>
        /// Returns 0 when the print folder was never created, so "nothing printed" holds whether or
        /// not a print step made the folder.
        /// </summary>
        private static int PrintCount(string dir) => Directory.Exists(Path.Combine(dir, "print")) ? Directory.GetFiles(Path.Combine(dir, "print")).Length : 0;

        [Fact]
        public void GarritixHandlerAnswersOnlyItsOwnEventsAndSwallowsFailures()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("eti-seed.sql");
            var handler = new GarritixHandler();
            // an event that is not one of the labels'
            Assert.False(handler.Entry(new GarritixContextEngine(man, L.VKBelegSave)));
            // the service-call number with a context of another kind: the failed cast is logged, the answer is false
            Assert.False(handler.Entry(new GarritixContextEngine(man, L.VKBelegProxyServiceCall)));
            // a stock posting whose movement type is not flagged for labels passes without printing
            var buchung = new LagerplatzBuchung(man, DateTime.Today, 2026) { Lagerbewegungsart = new Lagerbewegungsart(man, DateTime.Today) { Bewegungsart = "ZX" }, Artikelnummer = "E-100", MengeLager = 3 };
            // The handler answers true for a stock posting, yet with movement type ZX no print
            // file appears.
            Assert.True(handler.Entry(new GarritixContextLagerbuchung(man, L.WawiLagerbuchung, buchung)));
            Assert.Equal(0, PrintCount(dir));
        }

        [Fact]
        public void CompletionFeedbackPrintsOnlyWhenSwitchedOnAndForTypeSix()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("vpps10.sql", "eti-pps.sql");
            var handler = new GarritixHandler();
            // Fires the after-save feedback event for 2 pieces of P-100 on place handle 2 and
            // returns the answer of ExecuteGARRITIX. Clearing before registering leaves one
            // registration of the handler on each call.
            bool Fire(short typ)
            {
                var bag = new Renlarex.OfficeLine.Shared.ParameterBag();
                bag.ObjectValues["Rueckmeldung"] = new Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung
                {
                    RueckmeldungTyp = typ, BelegHandle = 1001, Artikelnummer = "P-100", Menge = 2,
                    Lagerplaetze = new LagerPositionCollection { new LagerPosition { PlatzHandle = 2, Menge = 2, MengeBasis = 2 } }
                };
                GarritixDefinitionManager.Clear();
                GarritixDefinitionManager.Register(handler);
                return man.ExecuteGARRITIX(L.FKMeld_AfterSave, new Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag(bag));
            }
            // another feedback type: handled, nothing printed
            Assert.True(Fire(3));
            Assert.Equal(0, PrintCount(dir));
            // printing on feedback switched off
            man.MainDevice.GenericConnection.ExecuteNonQuery("UPDATE KHKMandanten SET Wert = '0' WHERE Mandant = 1 AND Eigenschaft = 250200328");
            Assert.True(Fire(6));
            Assert.Equal(0, PrintCount(dir));
            // With printing switched off, no label row for P-100 is queued either.
            Assert.Equal(0, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE Artikelnummer = 'P-100'"));
        }

        [Fact]
        public void EanCheckDigitOfTwelveDigitsOrOfTheDigitsGiven()
        {
            // The twelve digits sum to 89 under weights 1,3,1,3…, so the check digit is (10 − 9)
            // mod 10 = 1.
            Assert.Equal("4006381333931", EANFunctions.EANCreateComplete("400638133393"));
            // The hyphen is dropped and the digits 4012345 are padded with zeros to twelve. Their
            // weighted sum is 31, which gives check digit 9.
            Assert.Equal("4012345000009", EANFunctions.EANCreateComplete("40-12345"));
            // a number is no "range used up" answer
            Assert.False(EANFunctions.EANNummernkreisIsFull("4012345678932"));
        }

        [Fact]
        public void LabelCountFollowsDefaultCountOrQuantityTimesTheFactorOfTheMode()
        {
            var config = new EtikettConfig { Faktor = 1m, FaktorEK = 0.5m, FaktorVK = 2m, FaktorPPS = 0.1m, Standardanzahl = 3 };
            // Without the extra true argument the default count of 3 is used, whatever the
            // quantity.
            Assert.Equal(3, EtikettConfigData.GetEtikettenAnzahl(config, EtikettModes.EkBeleg, 7m));
            // With the argument set, quantity times the purchase factor is used: 7 × 0.5 = 3.5
            // becomes 4.
            Assert.Equal(4, EtikettConfigData.GetEtikettenAnzahl(config, EtikettModes.EkBeleg, 7m, true));
            Assert.Equal(14, EtikettConfigData.GetEtikettenAnzahl(config, EtikettModes.VkBeleg, 7m, true));
            // 7 × 0.1 = 0.7 becomes 1, so a small fractional product is not cut to zero.
            Assert.Equal(1, EtikettConfigData.GetEtikettenAnzahl(config, EtikettModes.FaBelegAbmeldung, 7m, true));
            // Menu mode uses the plain Faktor: 7 × 1 = 7.
            Assert.Equal(7, EtikettConfigData.GetEtikettenAnzahl(config, EtikettModes.Menu, 7m, true));
        }

        [Fact]
        public void BackgroundJobLeavesTheQueueToARunningInstance()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var file = EtiDatabase.NewFile("eti-seed.sql");
            // Two sessions on the same database file stand for two running instances.
            var other = HostSession.Open(file, 1, null, HostSession.DefaultUser);
            var man = HostSession.Open(file, 1, null, HostSession.DefaultUser);
            // The other session holds the exclusive semaphore, so the job started in the second
            // session finds it taken. It prints nothing, and both queued labels keep IstGedruckt
            // 0.
            using (var sem = other.MultiUserServiceMain.AquireSemaphore(EtikettierungDruckEtikettenJob.SemphoreAutoverarbeiten, SemaphoreLockMode.ExclusiveWithoutWait))
            {
                Assert.False(sem.Failed);
                new EtikettierungDruckEtikettenJob(man).Execute();
                Assert.Equal(0, PrintCount(dir));
                Assert.Equal(2, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE IstGedruckt = 0"));
            }
        }

        [Fact]
        public void RfidWritesNothingWithoutExactlyOneTagInTheField()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("eti-seed.sql", "eti-rfid.sql");
            // The reader's field is taken from COM7.tags in the output folder, one tag per line.
            // An empty file means no tag.
            var tags = Path.Combine(dir, "COM7.tags");
            // no tag: a warning, nothing written
            File.WriteAllText(tags, "");
            var rfid = new RFIDFunctions(man, "E-100", new Renlarex.OfficeLine.Shared.ApplicationStateInfo());
            rfid.ConnectReader();
            rfid.Write();
            Assert.Equal(0, rfid.EtikettenBeschrieben);
            Assert.True(rfid.Errors.NumberOfWarnings > 0);
            // two tags: the read fails, neither is written
            File.WriteAllText(tags, "E200AAAA0000000000000001\nE200AAAA0000000000000002\n");
            rfid.Write();
            rfid.CloseReader();
            Assert.Equal(0, rfid.EtikettenBeschrieben);
            // The file is unchanged, showing that neither of the two tags was written.
            Assert.Equal("E200AAAA0000000000000001\nE200AAAA0000000000000002\n", File.ReadAllText(tags));
        }
    }
}
