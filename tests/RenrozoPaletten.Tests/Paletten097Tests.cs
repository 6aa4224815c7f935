/*
 * Exercises the 097 shipping-unit data services, containers, macros and pallet entry helpers. Each
 * test builds its own database file with the local NewFile, which copies the template and applies
 * the named seeds in order. Some tests work in-process on a Mandant and read containers or tables.
 * Others run macros through PalDatabase.Run and read the captured Console output or the tables
 * afterwards. One test registers a customization hook in the global definition manager and clears
 * it in finally, so later tests never see it.
 */
using System;
using System.IO;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace RenrozoPaletten.Tests
{
    /// <summary>The shipping-unit screens, load-carrier capture, batch-change labels and pallet entry helpers of 097.</summary>
    public class Paletten097Tests
    {
        /// <summary>
        /// Plug-in DLLs the host runner loads for the macro runs below.
        /// </summary>
        private static readonly string[] Rtd = { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.dll" };

        /// <summary>
        /// Seeds run after the template copy in the given order, so a later script can rely on rows
        /// from an earlier one.
        /// </summary>
        private static string NewFile(params string[] seeds)
        {
            var file = PalDatabase.NewFile();
            foreach (var s in seeds) RenlarexHost.HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s) });
            return file;
        }

        // RNZ-43: the shipping-unit master screen's data service reads pallet 340123450000001014 with its carrier.
        [Fact]
        public void VersandeinheitDataService_GetItem()
        {
            var man = PalDatabase.Open(NewFile("pal-ladungstraeger-seed.sql", "pal-097-seed.sql"));
            var ds = new VersandeinheitDataService();
            ds.Initialize(man);
            // The key is the shipping unit and the document year joined by "|".
            var result = ds.GetItem(new DataActionRequest { Key = "340123450000001014|2026" });
            Assert.Equal(DataActionResultStatus.Ok, result.Status);
            Assert.Equal(101, Convert.ToInt32(result.Data["PalID"]));
            Assert.Equal("EURO", Convert.ToString(result.Data["Ladungstraeger"]));
            // An unknown shipping unit comes back as a non-Ok status; GetItem does not throw.
            Assert.NotEqual(DataActionResultStatus.Ok, ds.GetItem(new DataActionRequest { Key = "340123450000009999|2026" }).Status);
        }

        // RNZ-43: an error the customization hook reports while pallet 340123450000001014 fills the screen's container, or
        // the container the pallet, stops the filling.
        [Fact]
        public void VersandeinheitMainDataContainer_HookFehlerBrichtAb()
        {
            var man = PalDatabase.Open(NewFile("pal-ladungstraeger-seed.sql", "pal-097-seed.sql"));
            // The container and dto are built before the hook exists, so this first conversion
            // succeeds and gives the reverse direction something to convert.
            var ve = VersandeinheitHelper.GetVersandeinheitMainContainer(man, 340123450000001014, 2026, false);
            var dto = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.VersandeinheitMainDataContainer.ToDataContainer(man, ve);
            // The registration is static and global, so the finally clears it even when an
            // assertion fails.
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Register(new HookFehler());
            try
            {
                Assert.Throws<ApplicationException>(() => belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.VersandeinheitMainDataContainer.ToDataContainer(man, ve));
                Assert.Throws<ApplicationException>(() => dto.FromDataContainer(man));
            }
            finally { Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear(); }
        }

        /// <summary>
        /// Reports an error only when the context is the shipping-unit container proxy and
        /// otherwise does nothing. It returns true either way, so only the appended error stops the
        /// filling.
        /// </summary>
        private class HookFehler : Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback
        {
            public bool Entry(Renlarex.OfficeLine.Shared.Customizing.IGarritixContext context)
            {
                (context as belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.GARRITIX.GarritixContextVersandeinheitMainContainerProxy)?.Errors.AppendError(1, "Hook");
                return true;
            }
        }

        // RNZ-43: 40 -> 30 pieces saved on the master screen are tracked as removal of the loaded 40 and re-entry of 30.
        [Fact]
        public void PalettenStamm_SaveEntnahmeMitGeladenemStand()
        {
            // Without a file, Open works on a fresh template copy, where the pallet holds 40 of
            // batch C1.
            var man = PalDatabase.Open();
            var stamm = new PalettenStamm(man, 340123450000001014, 2026);
            stamm.Load(true);
            // The new quantity of 30 goes to bin 1 with all 30 in batch C1, so batch and quantity
            // agree.
            var menge = new belnetor.Shared.MengePositionItem { MengeBasis = 30, LagerPlatzId = 1 };
            menge.Chargen.Add(new belnetor.Shared.ChargePositionItem { Charge = "C1", Menge = 30 });
            stamm.Palette.Positionen[0].SetMenge(menge);
            stamm.Save();
            // Event type 14 rows split by LagerWirkung. With 40 loaded and 30 saved, the -1 row
            // holds 40 and the +1 row holds 30, rather than a single difference of -10.
            const string sql = "select pp.MengeBasis from abaTrackingPalettenPos pp join abaTrackingEvent e on e.TrackingID = pp.TrackingID where e.EventTyp = 14 and e.LagerWirkung = @w";
            Assert.Equal(40m, man.MainDevice.ExecuteScalar<decimal>(sql, new { w = -1 }));
            Assert.Equal(30m, man.MainDevice.ExecuteScalar<decimal>(sql, new { w = 1 }));
        }

        // RNZ-44: delivery notes VLS carry load carriers; the capture dialog opens on the document's carriers.
        [Fact]
        public void LadungstraegerErfassung_BelegartUndDialog()
        {
            var file = NewFile("pal-ladungstraeger-seed.sql", "pal-097-seed.sql");
            var output = new StringWriter();
            var old = Console.Out;
            Console.SetOut(output);
            // The macro's output parameters are only printed, so Console is captured and restored
            // in finally.
            try { Assert.Equal(0, PalDatabase.Run(file, Rtd, "macro", "BelegerfassungLadungstraegerMacroProcess", "_Method=ValidateBelegartMitLadungstraeger", "_Erfassungsart=4000", "_Kennzeichen=VLS", "_BelegartMitLadungstraeger=0")); }
            finally { Console.SetOut(old); }
            // -1 is the true value: VLS counts as a document type with load carriers.
            Assert.Contains("_BelegartMitLadungstraeger = -1", output.ToString());

            var ds = new LadungstraegerErfassungDataService();
            ds.Initialize(PalDatabase.Open(file));
            var request = new DataServiceExecuteRequest { MethodName = "LadungstraegerErfassungOpenDialog", Data = new DataContainer() };
            // Parameters are named PrimaryKeyValue1 to 5 by count as they are added: document id,
            // capture type, customer account, the carrier JSON with empty lists, and the type
            // code.
            foreach (var p in new[] { "7001", "4000", "D10000", "{\"LtAuto\":[],\"LtLief\":[],\"LtRueck\":[]}", "VLS" })
                request.NamedParameters.Add(new NamedParameter("PrimaryKeyValue" + (request.NamedParameters.Count + 1), p));
            var response = ds.Execute(request);
            Assert.Equal(DataActionResultStatus.Ok, response.Status);
            Assert.Equal(7001, Convert.ToInt32(response.Data["BelID"]));
        }

        // RNZ-46: the batch-change label of pallet 340123450000001014 lists its batch C1 with nothing after it.
        [Fact]
        public void ChargenwechselEtikett_Zeilen()
        {
            var file = NewFile();
            // The macro writes the label rows into abaDruckChargenwechsel, which are read back
            // through a new session on the same file.
            Assert.Equal(0, PalDatabase.Run(file, Rtd, "macro", "VersandeinheitenStammChargenwechselEtikettMacro", "_ConnID=1", "_Versandeinheit=340123450000001014", "_Belegjahr=2026"));
            var man = PalDatabase.Open(file);
            // Batch C1 with 40 is followed by no other batch, which shows as "<keine>".
            Assert.Equal("<keine>", man.MainDevice.ExecuteScalar<string>("select Charge2 from abaDruckChargenwechsel where Charge1 = 'C1' and Charge1Menge = 40", null));
        }

        // RNZ-49: delivery notes VLS capture shipping units; a document type without the field does not. On a VLS that books
        // stock out, the entry screen of line 7101 (K-100, a shipping-unit article) gets its pallet 340123450000001014 (40
        // reserved) and the proposed pallet 340123450000001021 of its bin with nothing reserved yet (0 of 10).
        [Fact]
        public void PalettenErfassung_Belegart()
        {
            var man = PalDatabase.Open(NewFile("pal-ladungstraeger-seed.sql", "pal-097-seed.sql", "pal-lagerbuchung-seed.sql"));
            // Makes VLS book stock out, which this entry case needs.
            man.MainDevice.Execute("update ELBELORVKBelegarten set LagerbuchungWirkung = -1 where Kennzeichen = 'VLS'");
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            Assert.True(beleg.Load(7001));
            PalettenAbfErfassungsHelper.Prepare(man, beleg, beleg.Positionen[0]);
            var container = new DataContainer();
            PalettenAbfErfassungsHelper.BelegPositionToContainerPosition(man, beleg.Positionen[0], container);
            var zeilen = new System.Collections.Generic.List<string>();
            // Each row becomes "unit reserved/stock", for example "340123450000001021 0/10" for
            // the proposed pallet.
            foreach (DataContainer z in container.GetChild<DataContainerSet>("BelnetorPositionPalettenUI"))
                zeilen.Add(z["Versandeinheit"] + " " + z["Menge"] + "/" + z["Bestand"]);
            Assert.Equal(new[] { "340123450000001014 40/40", "340123450000001021 0/10" }, zeilen);
            Assert.True(PalettenErfassungsHelper.Validate(man, beleg));
            // Clearing the field for every document type turns the same document from valid to
            // invalid.
            man.MainDevice.Execute("update ELBELORVKBelegarten set USER_MitVersandeinheitenErfassung = 0");
            Assert.False(PalettenErfassungsHelper.Validate(man, beleg));
        }

        // RNZ-49: a line taking from two bins counts each bin's own pallets: 40 of pallet 340123450000001014 on bin 1 and 10
        // of pallet 340123450000001021 taken on bin 2 make 50.
        [Fact]
        public void PalettenErfassung_ZweiLagerplaetze()
        {
            var man = PalDatabase.Open(NewFile("pal-ladungstraeger-seed.sql", "pal-097-seed.sql", "pal-lagerbuchung-seed.sql"));
            man.MainDevice.Execute("update ELBELORVKBelegarten set LagerbuchungWirkung = -1 where Kennzeichen = 'VLS'");
            man.MainDevice.Execute("update abaPaletten set LagerplatzID = 2 where Versandeinheit = 340123450000001021");
            man.MainDevice.Execute("insert into ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) values (1, 7101, 2, 0, 0)");
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            Assert.True(beleg.Load(7001));
            var pos = beleg.Positionen[0];
            PalettenAbfErfassungsHelper.Prepare(man, beleg, pos);
            var container = new DataContainer();
            PalettenAbfErfassungsHelper.BelegPositionToContainerPosition(man, pos, container);
            foreach (DataContainer z in container.GetChild<DataContainerSet>("BelnetorPositionPalettenUI"))
                if (Convert.ToString(z["Versandeinheit"]) == "340123450000001021") { z["Menge"] = 10m; z["Dirty"] = true; }
            PalettenAbfErfassungsHelper.ContainerPositionToBelegPosition(man, pos, container);
            PalettenAbfErfassungsHelper.Execute(man, beleg, pos);
            // 40 from the bin-1 pallet plus 10 from the bin-2 pallet gives 50.
            Assert.Equal(50m, pos.MengeBasis);
        }
    }
}
