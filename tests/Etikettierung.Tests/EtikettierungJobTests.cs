/*
 * These tests drive each labelling entry point the way the host calls it. They cover the print
 * manager, the GTIN and RFID helpers, GarritixHandler.Entry with the host's context objects,
 * dispatch through ExecuteGARRITIX and the background print job. Each test opens its own database
 * copy from the listed seeds and, where it prints, a fresh output folder whose print subfolder
 * receives the rendered files. The assertions read the label tables back through EtiDatabase.Count
 * and Scalar.
 */
using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Etikettierung.Jobs;
using belnetor.Sage100.Wawi.Etikettierung;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.Wawi.Etikettierung.GARRITIX;
using belnetor.Sage100.Wawi.Etikettierung.RFID;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace Etikettierung.Tests
{
    /// <summary>One test per job of the labels (060/061/028) through the calls the host makes.</summary>
    public class EtikettierungJobTests
    {
        /// <summary>
        /// Lists the print files, or returns none when nothing has printed and the subfolder does
        /// not exist yet, so Assert.Single reports a count instead of throwing.
        /// </summary>
        private static string[] Prints(string dir) => Directory.Exists(Path.Combine(dir, "print")) ? Directory.GetFiles(Path.Combine(dir, "print")) : new string[0];

        // ETI-01
        [Fact]
        public void MasterDataLabelsArePreparedQueuedAndPrinted()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("eti-seed.sql");
            var manager = new EtikettenDruckManager(man, "sa", EtikettModes.Menu, false);
            manager.Initialize(true);
            // One configuration with Anzahl 2 yields the two label rows asserted below, and R-1
            // becomes the reference number of the job's details.
            manager.Prepare("E-100", 0, "", "", 5m, "R-1", "RZ", new[] { new EtikettConfig { Report = "Artikeletikett", Printer = "Zebra-01", Anzahl = 2 } });
            // The steps run in the host's order (Initialize, Prepare, ExecutePrepare, then Print),
            // and Print returns true once the job has printed.
            manager.ExecutePrepare();
            Assert.True(manager.Print());

            // Both rows belong to this job, carry the article's GTIN from the seed and are marked
            // printed with -1.
            Assert.Equal(2, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE DruckJobId = " + manager.DruckJob.Id + " AND EANNummer = '4012345678901' AND IstGedruckt = -1"));
            Assert.Equal("R-1", EtiDatabase.Scalar(man, "SELECT MAX(Referenznummer) FROM abaDruckEtikettenDetails WHERE DruckJobId = " + manager.DruckJob.Id));
            var print = Assert.Single(Prints(dir));
            Assert.Contains("Report: Artikeletikett", File.ReadAllText(print));
            Assert.Contains("Printer: Zebra-01", File.ReadAllText(print));
        }

        // ETI-02: the next free GTIN is written, the following one counts on; the written one is deleted again
        [Fact]
        public void NextFreeEanIsWrittenAndTheFollowingOneCountsOn()
        {
            var man = EtiDatabase.Open("eti-seed.sql");
            // GetNextFreeEAN only proposes a number; once WriteEAN has stored it on E-200, the
            // following call moves on to the next one.
            var ean = EANFunctions.GetNextFreeEAN(man);
            Assert.Equal("4012345678918", ean);
            Assert.Equal(1, EANFunctions.WriteEAN(man, "E-200", ean));
            Assert.Equal(ean, EANFunctions.EANNummer(man, "E-200", 0));
            Assert.Equal("4012345678925", EANFunctions.GetNextFreeEAN(man));
            // Deleting by column name and value frees the GTIN again; EANNummer may then return
            // null or empty, which the ?? treats alike.
            Assert.Equal(1, EANFunctions.DeleteEAN(man, "Artikelnummer", "E-200", ean));
            Assert.Equal("", EANFunctions.EANNummer(man, "E-200", 0) ?? "");
        }

        // ETI-02: the last number of the company's range is taken; the next one would carry into the company number
        [Fact]
        public void NextFreeEanStopsAtTheEndOfTheCompanyRange()
        {
            var man = EtiDatabase.Open("eti-seed.sql");
            // With this number taken, the proposal is the last one of the range, which
            // EANNummernkreisIsFull recognises.
            man.MainDevice.GenericConnection.ExecuteNonQuery("UPDATE ELBELORArtikelVarianten SET EANNummer = '4012345999997' WHERE Artikelnummer = 'E-200'");
            Assert.True(EANFunctions.EANNummernkreisIsFull(EANFunctions.GetNextFreeEAN(man)));
        }

        // ETI-03: a CAEN reader writes the SGTIN onto the single EPC tag in its field
        [Fact]
        public void CaenReaderWritesTheSgtin()
        {
            var dir = EtiDatabase.NewOutputFolder();
            // The file named after the reader's port lists the EPCs of the tags in its field, one
            // per line; after Write it holds the written SGTIN.
            File.WriteAllText(Path.Combine(dir, "COM7.tags"), "E200AAAA0000000000000001\n");
            var man = EtiDatabase.Open("eti-seed.sql", "eti-rfid.sql");
            // This company setting is the only difference from the next test; both paths must
            // write exactly one tag.
            man.MainDevice.GenericConnection.ExecuteNonQuery("UPDATE ELBELORMandanten SET Wert = '0' WHERE Eigenschaft = 250200318");
            // The reader is opened, written to and closed in that order; EtikettenBeschrieben
            // counts the tags written.
            var rfid = new RFIDFunctions(man, "E-100", new Renlarex.OfficeLine.Shared.ApplicationStateInfo());
            rfid.ConnectReader();
            rfid.Write();
            rfid.CloseReader();

            Assert.Equal(1, rfid.EtikettenBeschrieben);
            Assert.Equal(rfid.SGTIN, File.ReadAllText(Path.Combine(dir, "COM7.tags")).Trim());
        }

        // ETI-03
        [Fact]
        public void RfidTagGetsTheSgtinOfTheArticle()
        {
            var dir = EtiDatabase.NewOutputFolder();
            File.WriteAllText(Path.Combine(dir, "COM7.tags"), "E200AAAA0000000000000001\n");
            var man = EtiDatabase.Open("eti-seed.sql", "eti-rfid.sql");
            var rfid = new RFIDFunctions(man, "E-100", new Renlarex.OfficeLine.Shared.ApplicationStateInfo());
            rfid.ConnectReader();
            rfid.Write();
            rfid.CloseReader();

            Assert.Equal(1, rfid.EtikettenBeschrieben);
            Assert.Equal(rfid.SGTIN, File.ReadAllText(Path.Combine(dir, "COM7.tags")).Trim());
            // The SGTIN is written as hex and starts with 30, the SGTIN-96 header of the EPC
            // encoding.
            Assert.StartsWith("30", rfid.SGTIN);
            // Count converts whatever scalar comes back, so this checks that the stored serial of
            // E-100 is 1.
            Assert.Equal(1, EtiDatabase.Count(man, "SELECT Serial FROM abaSGTINSerial WHERE Artikelnummer = 'E-100'"));
        }

        // ETI-04
        [Fact]
        public void DocumentEntryServiceCallPreparesTheLabelsOfThePositions()
        {
            EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("telrirel-seed.sql", "eti-beleg.sql");
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            Assert.True(beleg.Load(1));
            // Both ids start at 0; the first Entry carries the container onto the document before
            // the service call reads them, the same values the production order test sets directly
            // in GarritixProperties.
            var container = new DataContainer();
            container.Fill("belnetorEtikettierungDruckjobId", 0);
            container.Fill("belnetorEtikettierungConnId", 0);
            var handler = new GarritixHandler();

            Assert.True(handler.Entry(new GarritixContextBelegProxyContainerToBeleg(man, L.BelegBelegProxyContainerToBelegEk, beleg, container)));
            Assert.True(handler.Entry(new GarritixContextBelegProxyServiceCall(man, L.VKBelegProxyServiceCall, beleg, "belnetorBelegerfassungEtikettendruckPrepareForm")));

            // The service call leaves the prepared positions as a list in the document's object
            // properties under this key.
            var positionen = (System.Collections.Generic.List<BelegerfassungEtikettendruckPosition>)beleg.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"];
            Assert.Equal(new[] { 36m, 10m }, positionen.Select(p => p.Menge).ToArray());
            // a sales document (4000) takes the delivery-note mode (17) and its report
            Assert.All(positionen, p => Assert.Equal("Lieferetikett", p.Bericht));
            Assert.Equal(2, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtikettenDetails WHERE BelID = 1"));
        }

        // ETI-05
        [Fact]
        public void StockPostingOfAFlaggedMovementTypePrintsLabels()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("eti-seed.sql");
            // Posts 3 units of E-100 with movement type ZU; the handler prints during Entry, so
            // the file exists right after the call.
            var buchung = new LagerplatzBuchung(man, DateTime.Today, 2026)
            {
                Lagerbewegungsart = new Lagerbewegungsart(man, DateTime.Today) { Bewegungsart = "ZU" },
                Artikelnummer = "E-100",
                MengeLager = 3
            };

            Assert.True(new GarritixHandler().Entry(new GarritixContextLagerbuchung(man, L.WawiLagerbuchung, buchung)));
            Assert.Contains("Report: Lageretikett", File.ReadAllText(Assert.Single(Prints(dir))));
        }

        // ETI-06
        [Fact]
        public void CompletionFeedbackPrintsTheLabelsOfTheStockPlaces()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("vpps10.sql", "eti-pps.sql");
            // Completion feedback of type 6 for order 1001: 4 pieces of P-100 booked onto stock
            // place handle 2.
            var rueckmeldung = new Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung
            {
                RueckmeldungTyp = 6, BelegHandle = 1001, Artikelnummer = "P-100", Menge = 4,
                Lagerplaetze = new LagerPositionCollection { new LagerPosition { PlatzHandle = 2, Menge = 4, MengeBasis = 4 } }
            };
            var bag = new Renlarex.OfficeLine.Shared.ParameterBag();
            bag.ObjectValues["Rueckmeldung"] = rueckmeldung;
            // Here the handler is reached through the company's dispatch rather than Entry, so the
            // registry is cleared first and this handler is the only one registered.
            GarritixDefinitionManager.Clear();
            GarritixDefinitionManager.Register(new GarritixHandler());

            Assert.True(man.ExecuteGARRITIX(L.FKMeld_AfterSave, new Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag(bag)));
            // 4 pieces, factor 1: one label a piece
            Assert.Equal(4, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE Artikelnummer = 'P-100' AND IstGedruckt = -1"));
            Assert.Contains("Report: FA-Fertigetikett", File.ReadAllText(Assert.Single(Prints(dir))));
        }

        // ETI-07
        [Fact]
        public void ProductionOrderServiceCallPreparesItsLabels()
        {
            EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("vpps10.sql", "eti-pps.sql");
            var fa = new Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man);
            Assert.True(fa.Load(1001));
            // Both ids start at 0; a value above 0 afterwards shows that the service call created
            // a print job and wrote its id back.
            fa.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"] = 0;
            fa.GarritixProperties.IntegerValues["belnetorEtikettierungConnId"] = 0;

            Assert.True(new GarritixHandler().Entry(new Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegHandlerDataServiceCall(
                man, L.FertigungsbelegProxyServiceCall, fa, "belnetorBelegerfassungEtikettendruckPrepareForm")));

            var positionen = (System.Collections.Generic.List<BelegerfassungEtikettendruckPosition>)fa.GarritixProperties.ObjectValues["belnetorEtikettendruckPositionen"];
            Assert.NotEmpty(positionen);
            Assert.All(positionen, p => Assert.Equal("FA-Werkstattetikett", p.Bericht));
            Assert.True(fa.GarritixProperties.IntegerValues["belnetorEtikettierungDruckjobId"] > 0);
        }

        // ETI-07: the order's label of an article with batch obligation 1 carries the order's batch
        [Fact]
        public void ProductionOrderLabelCarriesTheBatchOfAnArticleWithBatchObligationOne()
        {
            var man = EtiDatabase.Open("vpps10.sql", "eti-pps.sql");
            // Both changes must be in the database before Load, which reads them into the order.
            man.MainDevice.GenericConnection.ExecuteNonQuery("UPDATE ELBELORArtikel SET Chargenpflicht = 1 WHERE Mandant = 1 AND Artikelnummer = 'P-100'");
            man.MainDevice.GenericConnection.ExecuteNonQuery("UPDATE ELBELORPpsFaBelege SET USER_ChargePalVorlage = 'CH-81' WHERE Mandant = 1 AND BelID = 1001");
            var fa = new Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man);
            Assert.True(fa.Load(1001));

            // The item is built from the loaded order on the main device's connection and
            // transaction, and its mode matches the batch obligation of 1.
            var item = new DruckArtikelItem(man.MainDevice.ConnectionAdoNet.RealConnection, man.MainDevice.ConnectionAdoNet.RealTransaction).Get(man, fa, "sa", EtikettModes.Menu);
            Assert.Equal("CH-81", item.ChargeSeriennummer);
            Assert.Equal(1, item.ChargeSeriennummerModus);
        }

        // ETI-23
        [Fact]
        public void BackgroundJobPrintsThePendingLabelsOnce()
        {
            var dir = EtiDatabase.NewOutputFolder();
            var man = EtiDatabase.Open("eti-seed.sql");
            // The first run prints every pending label from the seed into one file and marks it
            // printed; the second run finds nothing pending and adds no file.
            new EtikettierungDruckEtikettenJob(man).Execute();

            Assert.Equal(0, EtiDatabase.Count(man, "SELECT COUNT(*) FROM abaDruckEtiketten WHERE IstGedruckt = 0"));
            Assert.Contains("Report: Artikeletikett", File.ReadAllText(Assert.Single(Prints(dir))));
            new EtikettierungDruckEtikettenJob(man).Execute();
            Assert.Single(Prints(dir));
        }
    }
}
