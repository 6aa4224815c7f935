using System.IO;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Xunit;

namespace RenrozoPaletten.Tests
{
    /// <summary>The RENROZO macros of 098, started by the host runner's own entry.</summary>
    public class RenrozoMacroTests
    {
        private static readonly string[] Plugins = { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.RENROZO.RealTimeData.dll" };

        // RNZ-28: the print of pallet 340123450000001014 (AppLibrary call of the label print) writes a print job with
        // the pallet, its position and batch C1 (expiry from the batch); read back, the job's pallet has the batch.
        [Fact]
        public void VersandeinheitDrucken_DruckjobMitPositionUndCharge()
        {
            var file = PalDatabase.NewFile();
            string[] plugins = { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.RENROZO.Etikettierung.RealTimeData.dll" };
            Assert.Equal(0, PalDatabase.Run(file, plugins, "call", "AppLibPrintFunctions", "VersandeinheitDrucken",
                "_Versandeinheiten=340123450000001014:2026", "_Drucker=ZEBRA1", "_Bericht=PAL1", "_AnzahlEtiketten=1"));

            Mandant man = PalDatabase.Open(file);
            Assert.Equal(new System.DateTime(2026, 12, 31), man.MainDevice.ExecuteScalar<System.DateTime>("select Verfallsdatum from abaDruckPalettenPosChargen where DruckJobId = 1 and Charge = 'C1'", null));
            var pm = new belnetor.Sage100.Wawi.RENROZO.Paletten.PalettenPrintManager();
            pm.LoadDruckPaletten(man, 1);
            var pal = Assert.Single(pm.DruckPaletten);
            Assert.Equal("ZEBRA1", pal.Drucker);
            var charge = Assert.Single(Assert.Single(pal.Positionen).Chargen);
            Assert.Equal(40m, charge.Menge);
            Assert.NotNull(man.MainDevice.ExecuteScalar<object>("select GedrucktDatum from abaPaletten where Versandeinheit = 340123450000001014", null));
        }

        // RNZ-14: rebuilding the batch usage of order 6001 (batch Q40 of 40 made from batch R6 of 6) stores the factor 6 / 40.
        [Fact]
        public void WareneinsatzChargeRebuild_FaktorIstMaterialJeErzeugnis()
        {
            var file = PalDatabase.NewFile();
            RenlarexHost.HostSession.Seed(file, new[] { Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "data", "rnz14-seed.sql") });
            Assert.Equal(0, PalDatabase.Run(file, Plugins, "macro", "WareneinsatzChargeRebuild", "RebuildComplete=1", "BelID=6001", "RebuildPpsEntries=1"));

            Mandant man = PalDatabase.Open(file);
            Assert.Equal(0.15m, man.MainDevice.ExecuteScalar<decimal>("select Faktor from abaWareneinsatzChargen where BelID = 6001 and WECharge = 'R6'", null));
        }

        // RNZ-50: the shipping-unit dialog opens for a sales document type with shipping units (VLF), not for VSD,
        // and always for a manual capture.
        [Fact]
        public void ValidateBelegartVe_NachBelegartUndManuell()
        {
            var file = PalDatabase.NewFile();
            var output = new StringWriter();
            var old = System.Console.Out;
            System.Console.SetOut(output);
            try
            {
                Assert.Equal(0, PalDatabase.Run(file, Plugins, "macro", "ValidateBelegartVe", "_Kennzeichen=VLF", "_Erfassungsart=4000", "_IstManuell=false", "_ValidateOpen=false"));
                Assert.Equal(0, PalDatabase.Run(file, Plugins, "macro", "ValidateBelegartVe", "_Kennzeichen=VSD", "_Erfassungsart=4000", "_IstManuell=false", "_ValidateOpen=true"));
                Assert.Equal(0, PalDatabase.Run(file, Plugins, "macro", "ValidateBelegartVe", "_Kennzeichen=VSD", "_Erfassungsart=4000", "_IstManuell=true", "_ValidateOpen=false"));
            }
            finally { System.Console.SetOut(old); }
            var lines = output.ToString();
            int first = lines.IndexOf("_ValidateOpen"), second = lines.IndexOf("_ValidateOpen", first + 1), third = lines.IndexOf("_ValidateOpen", second + 1);
            Assert.StartsWith("_ValidateOpen = True", lines.Substring(first));
            Assert.StartsWith("_ValidateOpen = False", lines.Substring(second));
            Assert.StartsWith("_ValidateOpen = True", lines.Substring(third));
        }

        // RNZ-52: two empty transport units are created for the driver, closed, and NTE1 exported with its pallet
        // into a file (protocol number, export date).
        [Fact]
        public void Transporteinheiten_AnlegenSchliessenExportieren()
        {
            var file = PalDatabase.NewFile();
            var export = Path.Combine(Path.GetTempPath(), "nte-" + System.Guid.NewGuid().ToString("N") + ".txt");
            Assert.Equal(0, PalDatabase.Run(file, Plugins, "macro", "EtikettierungCreateTransporteinheitLeer", "_AnzahlTransporteinheiten=2", "pLagerplatz=", "pKennzeichen=LKW", "pFahrer=Meier"));
            Assert.Equal(0, PalDatabase.Run(file, Plugins, "macro", "TransporteinheitExport", "Transporteinheiten=NTE1", "Dateiname=" + export));

            Mandant man = PalDatabase.Open(file);
            Assert.Equal(2, man.MainDevice.ExecuteScalar<int>("select count(*) from abaTransporteinheiten where Fahrer = 'Meier' and Kennzeichen = 'LKW'", null));
            Assert.NotNull(man.MainDevice.ExecuteScalar<object>("select ExportiertDatum from abaTransporteinheiten where Transporteinheit = 'NTE1'", null));
            Assert.StartsWith("NTE1;340123450000001014;2026;K-100;", File.ReadAllLines(export)[0]);
        }

        // RNZ-51: the placeholder group closing the special rule is removed; a rule without one stays.
        [Fact]
        public void PlatzhalterRemoveSonderregel_EntferntLetzteGruppe()
        {
            var file = PalDatabase.NewFile();
            var output = new StringWriter();
            var old = System.Console.Out;
            System.Console.SetOut(output);
            try
            {
                Assert.Equal(0, PalDatabase.Run(file, Plugins, "macro", "PlatzhalterRemoveSonderregel", "_Sonderregel=K{YY}-{Zaehler}"));
                Assert.Equal(0, PalDatabase.Run(file, Plugins, "macro", "PlatzhalterRemoveSonderregel", "_Sonderregel=K{YY}X"));
            }
            finally { System.Console.SetOut(old); }
            Assert.Contains("_Sonderregel = K{YY}-", output.ToString());
            Assert.Contains("_Sonderregel = K{YY}X", output.ToString());
        }
            // RNZ-27: labelling of order 5001 starts at work place AP07 (state, work place, printer, quantity on the order);
        // a shipping unit made there gets 24 K-100 with a new batch of the order and the batch's analyses. Without a
        // running labelling's work place argument the macro cancels.
        [Fact]
        public void Etikettierung_StartUndVersandeinheit()
        {
            var file = PalDatabase.NewFile();
            string[] plugins = { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.RENROZO.Etikettierung.RealTimeData.dll" };
            Assert.Equal(0, PalDatabase.Run(file, plugins, "macro", "EtikettierungStart", "pBelId=5001", "_EtikettierungBereich=1", "pArbeitsplatz=AP07", "pDrucker=Etikett-01", "pMenge=24"));
            Assert.Equal(0, PalDatabase.Run(file, plugins, "macro", "EtikettierungCreateVe", "pBelId=5001", "_EtikettierungBereich=1", "pArbeitsplatz=AP07", "pMenge=24", "_AnzahlVersandeinheiten=1"));
            Assert.NotEqual(0, PalDatabase.Run(file, plugins, "macro", "EtikettierungCreateVe", "pBelId=5001", "_EtikettierungBereich=1", "pMenge=24"));

            Mandant man = PalDatabase.Open(file);
            var dev = man.MainDevice;
            Assert.Equal(1, dev.ExecuteScalar<int>("select USER_StatusVEEtikettierung from ELBELORPpsFaBelege where BelID = 5001", null));
            Assert.Equal("AP07", dev.ExecuteScalar<string>("select USER_ArbeitsplatzVEEtikettierung from ELBELORPpsFaBelege where BelID = 5001", null));
            string charge = dev.ExecuteScalar<string>("select c.Charge from abaPalettenPosChargen c join abaPaletten p on p.Versandeinheit = c.Versandeinheit where p.ProdAuftragNr = 5001 and p.MaschinenNr = 'AP07'", null);
            Assert.Equal(24m, dev.ExecuteScalar<decimal>("select Menge from abaPalettenPosChargen where Charge = @charge", new { charge }));
            Assert.Equal(5001, dev.ExecuteScalar<int>("select USER_FaBelID from ELBELORChargen where Charge = @charge", new { charge }));
            Assert.Equal(2, dev.ExecuteScalar<int>("select count(*) from dalnoViaAnalysen where Charge = @charge", new { charge }));
            Assert.Equal(1, dev.ExecuteScalar<int>("select count(*) from abaPaletten where ProdAuftragNr = 5001 and MaschinenNr = 'AP07'", null));
        }
    }
}
