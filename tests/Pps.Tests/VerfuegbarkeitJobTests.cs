using System;
using System.Linq;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Dapper;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Fa = Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using belnetor.Sage100.Wawi.Verfuegbarkeit.GARRITIX;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

namespace Pps.Tests
{
    public class VerfuegbarkeitJobTests
    {
        private static readonly string[] Seeds = { "verf-seed.sql" };

        // VERF-10: the availability licence (app 41) is checked by the licence library, which refuses it.
        [Fact]
        public void Lizenzpruefung_Refused()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
            {
                var asi = new ApplicationStateInfo();
                Assert.False(BasicFunctions.Lizenzpruefung(man, null, true, asi));
            }
        }

        // VERF-01: BelegBeforeSave on order confirmation 1 (check on, mode warning) runs the sales availability manager,
        // which stops at the refused licence; the document is not saved.
        [Fact]
        public void BelegBeforeSave_StopsAtLicence()
        {
            var db = TestHost.NewFile(Seeds);
            using (var man = TestHost.Open(db))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                var ctx = new GarritixContextBelegBeforeSave(man, GarritixDefinitionManager.GarritixListId.BelegBeforeSave, beleg);
                var ok = new GarritixHandlerAbf().Entry(ctx);
                Assert.False(ok);
                Assert.True(ctx.DoNotSave);
                Assert.Contains("Verfügbarkeitsanzeige (41) ist keine Lizenz vorhanden", ctx.Message);
            }
        }
            private static readonly string[] FaSeeds = { "vpps10.sql", "verf-seed.sql" };
        private static readonly string[] DialogSeeds = { "verf-seed.sql", "verf-128-seed.sql" };

        private static void Property(Mandant man, int id, string value) =>
            man.MainDevice.RealConnection().Execute("INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, @id, 0, '*', @value)", new { id, value });

        /// <summary>A production order's check event as the host fires it: 188's bag context with the order under "FABeleg".</summary>
        private static (bool ok, Fa.Beleg fa) FireFa(Mandant man, GarritixDefinitionManager.GarritixListId id, int belId)
        {
            var fa = new Fa.Beleg(man);
            Assert.True(fa.Load(belId));
            var bag = new ParameterBag();
            bag.ObjectValues["FABeleg"] = fa;
            var ok = man.ExecuteGARRITIX(id, new GarritixContextParameterBag(bag)) ;
            return (ok, fa);
        }

        // VERF-02: scheduling-in production order 1001 with the production check on (250204114 = 1) stops at the refused
        // licence (app 41): scheduling-in is cancelled and the scheduling-in flag is cleared again.
        [Fact]
        public void FaBelegCheckBeforeEinlasten_StopsAtLicence()
        {
            using (var man = TestHost.Open(TestHost.NewFile(FaSeeds)))
            {
                Property(man, 250204114, "1");
                GarritixDefinitionManager.Register(new GarritixHandlerPps());
                try
                {
                    var (ok, fa) = FireFa(man, GarritixDefinitionManager.GarritixListId.FaBelegCheckBeforeEinlasten, 1001);
                    Assert.True(ok);
                    Assert.Equal(-1, fa.Bag.ShortValues["CancelEinlasten"]);
                    Assert.Equal(0, fa.GarritixProperties.ShortValues["abaVerfuegbarkeitEinlasten"]);
                    Assert.Contains("(41)", fa.Errors.GetDescriptionSummary());
                }
                finally { GarritixDefinitionManager.Clear(); }
            }
        }

        // VERF-02: with the production check off (no 250204114) the order gets the dummy manager, which checks nothing:
        // scheduling-in goes on, the flag stays set for the save events that follow; scheduling an order that is not
        // scheduled in does nothing.
        [Fact]
        public void FaBelegCheck_NoCheckPassesAndUnscheduledIsSkipped()
        {
            using (var man = TestHost.Open(TestHost.NewFile(FaSeeds)))
            {
                GarritixDefinitionManager.Register(new GarritixHandlerPps());
                try
                {
                    var (ok, fa) = FireFa(man, GarritixDefinitionManager.GarritixListId.FaBelegCheckBeforeEinlasten, 1001);
                    Assert.True(ok);
                    Assert.False(fa.Bag.ExistParameter("CancelEinlasten"));
                    Assert.Equal(-1, fa.GarritixProperties.ShortValues["abaVerfuegbarkeitEinlasten"]);
                    Assert.IsType<PpsVerfuegbarkeitManagerDummy>(fa.GetVerfuegbarkeitManager());

                    Property(man, 250204114, "1");
                    var (ok2, fa2) = FireFa(man, GarritixDefinitionManager.GarritixListId.FaBelegCheckBeforeTerminieren, 1001);
                    Assert.True(ok2);
                    Assert.Null(fa2.GetVerfuegbarkeitManager());
                    Assert.False(fa2.Bag.ExistParameter("CancelTerminieren"));
                }
                finally { GarritixDefinitionManager.Clear(); }
            }
        }

        // VERF-03: a new document's lines without a delivery date get the setup's default date (250204131); the old date
        // is kept in USER_LieferterminUrsprung.
        [Fact]
        public void SetDefaultLiefertermin_FillsLinesWithoutDate()
        {
            using (var man = TestHost.Open(TestHost.NewFile(DialogSeeds)))
            {
                Property(man, 250204131, "2027-01-15");
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                Assert.True(new GarritixHandlerAbf().Entry(new GarritixContextBeleg(man, GarritixDefinitionManager.GarritixListId.SetDefaultLiefertermin, beleg)));
                Assert.All(beleg.Positionen, p => Assert.Equal(new DateTime(2027, 1, 15), p.Liefertermin));
            }
        }

        private static GarritixContextBelegProxyServiceCall ServiceCall(Mandant man, Beleg beleg, string name)
        {
            beleg.Positionen[0].Bag.ShortValues["IsSelected"] = -1;
            var ctx = new GarritixContextBelegProxyServiceCall(man, GarritixDefinitionManager.GarritixListId.BelegProxyServiceCall, beleg, name);
            Assert.True(new belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.GARRITIX.GarritixHandler().Entry(ctx));
            return ctx;
        }

        // VERF-04: the availability dialog's "create demand coverer" on the selected line records a request in the mode
        // the dialog passes (default: today); the coverer itself is built on the save (Synchronize).
        [Fact]
        public void DialogVerfuegbarkeitCreateBedarfsdecker_RecordsRequest()
        {
            using (var man = TestHost.Open(TestHost.NewFile(DialogSeeds)))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                ServiceCall(man, beleg, "DialogVerfuegbarkeitCreateBedarfsdecker");
                Assert.True(BedarfsdeckerManager.HatBedarfsDeckerRequest(beleg.Positionen[0]));
                Assert.False(BedarfsdeckerManager.HatBedarfsDeckerRequest(beleg.Positionen[1]));
            }
        }

        // The dialog's "next line" moves the selection from line 9 to line 10 (not found by text comparison of numbers).
        [Fact]
        public void DialogVerfuegbarkeitNextSelectedPosition_From9To10()
        {
            using (var man = TestHost.Open(TestHost.NewFile(DialogSeeds)))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                beleg.Positionen[0].Positionsnummer = "9";
                beleg.Positionen[1].Positionsnummer = "10";
                ServiceCall(man, beleg, "DialogVerfuegbarkeitNextSelectedPosition");
                Assert.Equal(-1, beleg.Positionen[1].Bag.ShortValues["IsSelected"]);
            }
        }

        // VERF-06: changing the fixed date (FunctionCallParameter3 "Fixtermin:=…") sets the document's USER_Fixtermin.
        [Fact]
        public void FixterminAendern_SetsFixtermin()
        {
            using (var man = TestHost.Open(TestHost.NewFile(DialogSeeds)))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                beleg.Positionen[0].Bag.ShortValues["IsSelected"] = -1;
                var ctx = new GarritixContextBelegProxyServiceCall(man, GarritixDefinitionManager.GarritixListId.BelegProxyServiceCall, beleg, "FixterminAendern");
                ctx.NamedParameters.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter("FunctionCallParameter3", "Fixtermin:=2027-01-22"));
                Assert.True(new belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.GARRITIX.GarritixHandler().Entry(ctx));
                Assert.Equal(new DateTime(2027, 1, 22), beleg.GetBelegFixtermin());
            }
        }
        // VERF-05: the availability dialog on line 1 (36 pieces, no stock, nothing ordered): Validate answers "offer the
        // dialog", Prepare fills the dialog's fields and its stock rows (today: 0 available), Uebernahme of today's row
        // lowers the line to the 0 pieces available and moves its date to today.
        [Fact]
        public void DialogVerfuegbarkeit_ValidatePrepareUebernahme()
        {
            using (var man = TestHost.Open(TestHost.NewFile(DialogSeeds)))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                var props = beleg.Positionen[0].GARRITIXProperties;
                ServiceCall(man, beleg, "DialogVerfuegbarkeitValidate");
                Assert.Equal(-1, props.ShortValues["BelnetorDialogVerfuegbarkeitValidate"]);
                ServiceCall(man, beleg, "DialogVerfuegbarkeitPrepare");
                Assert.Equal("A-100", props.StringValues["BelnetorVerfuegbarkeitArtikelnummer"]);
                Assert.Equal(36m, props.DecimalValues["BelnetorVerfuegbarkeitMenge"]);
                Assert.Equal(36m, props.DecimalValues["belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce"]);
                var rows = (System.Collections.Generic.IEnumerable<belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand.Artikelbestand>)props.ObjectValues["BelnetorVerfuegbarkeitBelegPosInfo"];
                Assert.Equal(DateTime.Today, rows.Last().Datum);
                props.StringValues["BelnetorVerfuegbarkeitLieferterminSelected"] = rows.Last().Datum.ToString("g");
                ServiceCall(man, beleg, "DialogVerfuegbarkeitUebernahme");
                Assert.Equal(0m, beleg.Positionen[0].MengeBasis);
                Assert.Equal(DateTime.Today, beleg.Positionen[0].Liefertermin);
                Assert.Equal(10m, beleg.Positionen[1].MengeBasis);
            }
        }
    }
}
