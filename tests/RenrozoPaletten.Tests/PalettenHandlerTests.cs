using System;
using System.IO;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using belnetor.Sage100.Wawi.KonsiLager.RENROZO.GarritixHandler;
using RenlarexHost;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

namespace RenrozoPaletten.Tests
{
    /// <summary>The pallet handlers of 096, the pallet macros of 097 and the Konsi pallet handlers of 072.</summary>
    public class PalettenHandlerTests
    {
        private static readonly string[] Gx = { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.RENROZO.Paletten.GARRITIX.dll" };
        private static readonly string[] Rtd = { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.dll" };

        private static string NewFile(params string[] seeds)
        {
            var file = PalDatabase.NewFile();
            foreach (var s in seeds) HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s) });
            return file;
        }

        private static int Count(string file, string sql) => PalDatabase.Open(file).MainDevice.ExecuteScalar<int>(sql, null);

        // RNZ-42: before the take-over the pallet counts of a count list that no longer exists (9) are removed, those of
        // list 5 stay; after list 5 is deleted its pallet counts go too.
        [Fact]
        public void Inventur_UebernahmeUndLoeschen()
        {
            var file = NewFile("pal-inventur-seed.sql", "pal-097-seed.sql");
            Assert.Equal(0, PalDatabase.Run(file, Gx, "garritix", "_140List", "ZaehlisteId=5"));
            Assert.Equal(0, Count(file, "select count(*) from abaIVPaletten where ZaehllisteID = 9"));
            Assert.Equal(1, Count(file, "select count(*) from abaIVPaletten where ZaehllisteID = 5"));
            Assert.Equal(0, PalDatabase.Run(file, Gx, "garritix", "_266List", "ZaehlisteId=5"));
            Assert.Equal(0, Count(file, "select count(*) from abaIVPaletten"));
        }

        // RNZ-40: loading delivery note 7001 puts its delivered 2 EURO into the document's load-carrier JSON, which the
        // proxy hands on to the container.
        [Fact]
        public void BelegLaden_LadungstraegerInsContainer()
        {
            var file = NewFile("pal-ladungstraeger-seed.sql", "pal-097-seed.sql");
            var output = new StringWriter();
            var old = Console.Out;
            Console.SetOut(output);
            try { Assert.Equal(0, PalDatabase.Run(file, Gx, "garritix", "_167List+_226List", "BelID=7001")); }
            finally { Console.SetOut(old); }
            Assert.Contains("container: belnetorPalettenLadungstraegerJson={\"LtAuto\":[],\"LtLief\":[{\"UserDefinedFieldsClassName\":\"Ladungstraeger\",\"Mandant\":1,\"Ladungstraeger\":\"EURO\"", output.ToString());
        }

        private static string Output(string file, string[] plugins, params string[] command)
        {
            var output = new StringWriter();
            var old = Console.Out;
            Console.SetOut(output);
            try { Assert.Equal(0, PalDatabase.Run(file, plugins, command)); }
            finally { Console.SetOut(old); }
            return output.ToString();
        }

        // RNZ-40: saving delivery note 7001 (type VLS with load carriers) stores the pallet's EURO as automatic carrier beside
        // the 2 delivered ones and books both to the customer's lending account (the lending job is refused by its licence).
        [Fact]
        public void BelegSpeichern_LadungstraegerUndVerleihbuchungen()
        {
            var file = NewFile("pal-ladungstraeger-seed.sql", "pal-097-seed.sql");
            Assert.Equal(0, PalDatabase.Run(file, Gx, "garritix", "_64List", "BelID=7001"));
            Assert.Equal(1, Count(file, "select Anzahl from abaVKLadungstraeger where BelId = 7001 and Verursacher = 0 and Ladungstraeger = 'EURO'"));
            Assert.Equal(3, Count(file, "select Bestand from abaVerleihbestaende where Artikelnummer = 'LT-EURO' and Empfaenger = 'D10000'"));
        }

        // RNZ-40: the entry dialog's service call builds the automatic carriers from the pallets the line's VBA string names.
        [Fact]
        public void ServiceCall_LadungstraegerAusPalettenDerPosition()
        {
            var file = NewFile("pal-ladungstraeger-seed.sql", "pal-097-seed.sql");
            var output = Output(file, Gx, "garritix", "_248List+_186List+_226List", "BelID=7001", "Position=1",
                "Container.belnetorBelegPositionPalettenLadungstraegerVBA=340123450000001014::2026::0::HL::40", "ServiceCall=LadungstraegerErfassungPrepareDialog");
            Assert.Contains("belnetorPalettenLadungstraegerJson={\"LtAuto\":[{\"UserDefinedFieldsClassName\":\"Ladungstraeger\",\"Mandant\":1,\"Ladungstraeger\":\"EURO\"", output);
        }

        // RNZ-41: loading stock booking 501 lists its pallet for the stock-posting screen, the pallet fields are read-only
        // and go into the container; the external batch travels from the container to the batch entry and back.
        [Fact]
        public void Lagerbuchung_PalettenUndChargeExtern()
        {
            var file = NewFile("pal-lagerbuchung-seed.sql");
            var output = Output(file, Gx, "garritix", "_512List+_497List+_495List", "BuchungsID=501");
            Assert.Contains("read-only: belnetorVersandeinheitenPosFlatItems,belnetorVersandeinheitenSerialisiert; hidden: ;", output);
            Assert.Contains("container: belnetorIstVeArtikel=-1, belnetorVersandeinheitenSerialisiert=340123450000001014 (40", output);
            output = Output(NewFile(), Gx, "garritix", "_515List+_516List", "Artikelnummer=K-100", "Charge=C1", "Container.belnetorChargeExtern=EXT-7");
            Assert.Contains("batch C1 [belnetorChargeExtern=EXT-7]", output);
        }

        // RNZ-48: the workstation's printer, report, scale and bin are stored as properties of the client.
        [Fact]
        public void ClientEinstellungen_Speichern()
        {
            var file = NewFile();
            Assert.Equal(0, PalDatabase.Run(file, Rtd, "macro", "SaveClientEinstellungen", "ClientName=AP07", "Lagerplatz=1", "Drucker=ZEBRA1", "Bericht=PAL1", "Waage=W1"));
            Assert.Equal(1, Count(file, "select count(*) from abaEigenschaften where Eigenschaft = 3901 and Bereich = 'AP07' and Wert = 'ZEBRA1'"));
            Assert.Equal(1, Count(file, "select count(*) from abaEigenschaften where Eigenschaft = 3904 and Bereich = 'AP07' and Wert = 'W1'"));
        }

        // RNZ-47: deleting the processing messages of pallet 340123450000001014 clears its scan fault.
        [Fact]
        public void VerarbeitungsMeldungen_Loeschen()
        {
            var file = NewFile("pal-097-seed.sql");
            Assert.Equal(0, PalDatabase.Run(file, Rtd, "macro", "VersandeinheitVerarbeitungsMeldungenMacroProcess", "_Method=Delete", "_Versandeinheit=340123450000001014", "_Belegjahr=2026"));
            Assert.Equal(0, Count(file, "select count(*) from abaPaletten where Versandeinheit = 340123450000001014 and (IstScanVerarbeitetFehler <> 0 or ScanVerarbeitetMeldung is not null)"));
        }

        // RNZ-45: a correction issue (movement 1) of 3 EURO to customer D10000 books 3 of the rental article LT-EURO; the
        // lending job itself is refused by its licence (66), so the macro ends cancelled.
        [Fact]
        public void LadungstraegerKorrekturbuchung_Ausgabe()
        {
            var file = NewFile("pal-ladungstraeger-seed.sql");
            Assert.Equal(3, PalDatabase.Run(file, Rtd, "macro", "LadungstraegerKorrekturbuchungMacroProcess", "_Method=LadungstraegerKorrekturbuchungExecute", "_Bewegungskennung=1",
                "_Bewegungsdatum=2026-12-18", "_Bewegungsreferenz=K1", "_EmpfaengerKto=D10000", "_EmpfaengerSpedition=", "_Ladungstraeger=EURO", "_Anzahl=3", "_LadungstraegerTyp=0"));
            Assert.Equal(3, Count(file, "select MengeBasis from abaVerleihbuchungen where Artikelnummer = 'LT-EURO' and Empfaenger = 'D10000'"));
            Assert.Equal(3, Count(file, "select Bestand from abaVerleihbestaende where Artikelnummer = 'LT-EURO' and Empfaenger = 'D10000'"));
        }

        // KONSI-03: with RENROZO installed the Konsi factory builds 072's pallet variant of the position save.
        [Fact]
        public void KonsiFactory_BautPalettenVariante()
        {
            var man = PalDatabase.Open(NewFile("pal-ladungstraeger-seed.sql"));
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            Assert.True(beleg.Load(7001));
            var ctx = new GarritixContextBeleg(man, GarritixDefinitionManager.GarritixListId.BelegPositionStavSave, beleg);
            using (var engine = KonsiBuildFactory.GetBuildEngine(man, ctx, beleg, null, null, true, false))
                Assert.IsType<KonsiGarritixHandlerBelegSavePaletten>(engine);
        }
    }
}
