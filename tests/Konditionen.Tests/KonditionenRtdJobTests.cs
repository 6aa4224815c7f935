/*
 * Exercises the conditions module on a fresh database file per test, both directly through its
 * event handler and in-process through the host runner. Invoice registers the handler on the
 * static definition manager and loads invoice 4801. RunMacro clears that manager, starts the host
 * with the plug-in assembly and returns everything the host printed. Tests that run the host and
 * then check stored rows pass the same file to each run and reopen it afterwards, so a counter
 * advanced by one run is seen by the next and by the queries.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Konditionen.Pelriro;
using belnetor.Sage100.Wawi.Konditionen;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.BusinessProcesses;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataServices;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace Konditionen.Tests
{
    /// <summary>The conditions' GARRITIX handler (067) and RealTimeData plug-in (069) on invoice 4801 (12 x A-100 at 20.00, list KL1:
    /// 2 % invoice-effective, 3 % bonus), its stored conditions removed; 145's booking kinds and booking matrix.</summary>
    public class KonditionenRtdJobTests
    {
        private static Beleg Invoice(Mandant man)
        {
            // Clearing before registering keeps handlers left over from an earlier test from
            // firing twice on the same event.
            GarritixDefinitionManager.Clear();
            GarritixDefinitionManager.Register(new belnetor.Sage100.Wawi.Konditionen.GARRITIX.GarritixHandler());
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            // Load must succeed for 4801, otherwise every event fired on the document would run
            // against an empty invoice.
            Assert.True(beleg.Load(4801));
            return beleg;
        }

        /// <summary>The host runner with 069's plug-in; what it prints.</summary>
        private static string RunMacro(string file, params string[] command)
        {
            // Clears the handler that Invoice may have registered in this process, so it does not
            // run alongside the one the host loads from the plug-in.
            GarritixDefinitionManager.Clear();
            // The plug-in path is the file the conditions assembly was loaded from, found through
            // one of its types.
            var plugin = typeof(KonditionenAuskunftBusinessProcess).Assembly.Location;
            var previous = Console.Out;
            var output = new StringWriter();
            // Console output is redirected so that the macro's printed parameters can be asserted
            // as text.
            Console.SetOut(output);
            // The host must exit with 0; the finally block restores the console even when that
            // assertion throws, so later tests still print normally.
            try { Assert.Equal(0, RenlarexHost.Program.Main(new[] { "--db", file, "--plugin", plugin }.Concat(command).ToArray())); }
            finally { Console.SetOut(previous); }
            return output.ToString();
        }

        // KOND-05
        [Fact]
        public void DocumentEvents_CalculateStoreAndDeleteTheConditionsOfALine()
        {
            var man = KonditionenDatabase.Open(KonditionenDatabase.NewRtdFile());
            var beleg = Invoice(man);
            var pos = beleg.Positionen[0];
            // Both position events must report success before the save events below, which depend
            // on the line's quantity being set.
            foreach (var id in new[] { L.BelegpositionAfterSetArtikelAnzahl, L.BelegpositionAfterSetMenge })
                Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBelegPosition(man, id, pos)));
            Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBelegBeforeSave(man, L.BelegBeforeSave, beleg)));
            // Before-save and after-insert fire in that order; the stored rows are queried only
            // after the insert event.
            Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBeleg(man, L.BelegAfterInsert, beleg)));

            // Ordering by KonditionID keeps the amounts in a fixed order for the comparison below.
            var rows = man.MainDevice.Query<dynamic>("SELECT * FROM abaKondVKBelPos WHERE Mandant = 1 AND BelPosID = 48011 ORDER BY KonditionID").ToList();
            // Trace: 12 x 20.00 = 240.00; 2 % gives 4.80, leaving 235.20; 3 % of 235.20 is 7.056,
            // stored as 7.06.
            Assert.Equal(new[] { 4.8, 7.06 }, rows.Select(r => (double)Convert.ToDouble(r.Betrag)).ToArray());     // 2 % of 240.00, 3 % of 235.20
            // The gross amount stays 240, so storing the conditions leaves the document total
            // unchanged.
            Assert.Equal(240m, beleg.Bruttobetrag);

            Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBelegPosition(man, L.BelegpositionAfterDelete, pos)));
            // The delete event must leave no condition rows at all for company 1, not only those
            // of this line.
            Assert.Equal(0L, man.MainDevice.ExecuteScalar<long>("SELECT COUNT(*) FROM abaKondVKBelPos WHERE Mandant = 1"));
        }

        // KOND-06
        [Fact]
        public void ServiceCallReInitKonditionen_ThenThePositionContainerCarriesTheConditions()
        {
            var man = KonditionenDatabase.Open(KonditionenDatabase.NewRtdFile());
            var beleg = Invoice(man);
            // The service call is identified by its name string; it must succeed before the
            // container is filled.
            Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBelegProxyServiceCall(man, L.BelegProxyServiceCall, beleg, "BelnetorKonditionenReInitKonditionen")));

            var container = new DataContainer();
            Assert.True(GarritixDefinitionManager.Fire(new GarritixContextBelegPositionProxyBelegPositionToContainerPosition(man, L.Belegposition_BelegProxyToContainer, beleg.Positionen[0], container)));
            var set = container.GetChild<DataContainerSet>("BelnetorKonditionen");
            // The ids are sorted before comparing, so the order of the set itself is not relied
            // on.
            Assert.Equal(new[] { 1, 2 }, set.Select(c => Convert.ToInt32(c["KonditionID"])).OrderBy(i => i));
            Assert.Equal("KL1", set[0]["KonditionListeID"]);
        }

        // KOND-08, KOND-09: a new condition draws its number from the counter "abakonditionen"; the copy of condition 1 into
        // list KL2 gets the next number and keeps the article group of the original.
        [Fact]
        public void MacrosErfassungAndKopieren_NumberAndCopyTheCondition()
        {
            var file = KonditionenDatabase.NewRtdFile();
            // The empty parameter asks the macro for a new number; with the seeded counter it
            // prints 42.
            Assert.Contains("_KonditionIDTan = 42", RunMacro(file, "macro", "MacroErfassungKonditionen", "_KonditionIDTan="));
            // Runs on the same file as the call above, so the counter has already advanced and the
            // copy receives 43.
            Assert.Contains("_ID_Neu = 43", RunMacro(file, "macro", "MacroArtikelkonditionKopieren", "ID_Alt=1", "KonditionTyp=0", "KonditionGruppe=SKONTO",
                                                      "KonditionListeID=KL2", "Ebene=1", "copyArtikel=true"));

            var man = KonditionenDatabase.Open(file);
            // Single fails if the copy was written twice or not at all.
            var copy = man.MainDevice.Query<dynamic>("SELECT * FROM abaKonditionen WHERE Mandant = 1 AND KonditionID = 43").Single();
            Assert.Equal("KL2", (string)copy.KonditionListeID);
            // Compared to 6 decimal places so that a stored floating-point rate still matches 2.0.
            Assert.Equal(2.0, Convert.ToDouble(copy.KonditionSatz), 6);
            Assert.Equal("G1", man.MainDevice.ExecuteScalar<string>("SELECT Artikelgruppe FROM abaKonditionArtikel WHERE Mandant = 1 AND KonditionID = 43"));
        }

        // KOND-10
        [Fact]
        public void MacroMaskiereString_MasksAndUnmasks()
        {
            var file = KonditionenDatabase.NewRtdFile();
            // Masking a:b={c} must print exactly this string, with the masked sequences in the
            // order of the original characters.
            Assert.Contains("_Output = a$xx0058xx$b$xx0061xx$$xx0123xx$c$xx0125xx$", RunMacro(file, "macro", "MacroMaskiereString", "_Input=a:b={c}"));
            // Feeding the masked text back with _Demaskieren=true must give the original input, so
            // the two directions are inverse.
            Assert.Contains("_Output = a:b={c}", RunMacro(file, "macro", "MacroMaskiereString", "_Input=a$xx0058xx$b$xx0061xx$$xx0123xx$c$xx0125xx$", "_Demaskieren=true"));
        }

        // KOND-11
        [Fact]
        public void PreisherkunftErfassungDataService_GetItemBuildsTheRecordOfTheDocument()
        {
            var man = KonditionenDatabase.Open(KonditionenDatabase.NewRtdFile());
            var service = new PreisherkunftErfassungDataService();
            // Initialize binds the service to the company and comes before GetItem.
            service.Initialize(man);
            var result = service.GetItem(new DataActionRequest { Key = "VRE 300123" });

            // The record's Beleg field echoes the key, and its child collection must not be empty.
            Assert.Equal(DataActionResultStatus.Ok, result.Status);
            Assert.Equal("VRE 300123", result.Data["Beleg"]);
            Assert.NotEmpty(result.Data.GetChild<DataContainerSet>("PreisherkunftCollection"));
        }

        // KOND-12: the staggered discounts are left out, the rest sorted by tier quantity, then condition id.
        [Fact]
        public void KonditionenAuskunft_ListsTheConditionsWithoutStaggeredDiscounts()
        {
            // Trace: condition 3 (STAFFEL, type 4, tier quantity 10) is dropped; 1 and 2 both have
            // tier quantity 0, so the id decides and SKONTO (1) comes before BONUS (2).
            var json = "[{\"KonditionID\":2,\"KonditionGruppe\":\"BONUS\",\"StaffelMenge\":0,\"KonditionTyp\":1},"
                     + "{\"KonditionID\":3,\"KonditionGruppe\":\"STAFFEL\",\"StaffelMenge\":10,\"KonditionTyp\":4},"
                     + "{\"KonditionID\":1,\"KonditionGruppe\":\"SKONTO\",\"StaffelMenge\":0,\"KonditionTyp\":0}]";
            var output = RunMacro(KonditionenDatabase.NewRtdFile(), "process", "KonditionenAuskunftBusinessProcess", "pKonditionenJson=" + json);
            Assert.Contains("2 row(s)", output);
            // Compares ordinal positions of the two groups in the printed output to check the sort
            // order.
            Assert.True(output.IndexOf("Gruppe=SKONTO", StringComparison.Ordinal) < output.IndexOf("Gruppe=BONUS", StringComparison.Ordinal));
            Assert.DoesNotContain("STAFFEL", output);
        }

        // KOND-13: the licence edit (app 54) is refused by the licence library; the call cancels the macro.
        [Fact]
        public void Licence_IsRefused()
        {
            var man = KonditionenDatabase.Open(KonditionenDatabase.NewRtdFile());
            var errors = new ApplicationStateInfo();
            // Refusal is not thrown; it is recorded in the errors collection passed as the last
            // argument.
            belnetor.Sage100.Integration.Security.GetLicense(man, 54, "Konditionen", 2, false, true, true, errors);
            Assert.NotEqual(0, errors.Count);
            // without a display: the refusal's message box cannot wait for an OK, the call ends cancelled
            Environment.SetEnvironmentVariable("DISPLAY", null);
            // Runs the licence edit through the host's call command on a fresh file and checks the
            // cancel flag it prints.
            Assert.Contains("_Canceled = True", RunMacro(KonditionenDatabase.NewRtdFile(), "call", "AppLibrarySecurity", "SecurityLicenseEdit"));
        }

        // KOND-14: the tax kinds a booking kind accepts (modes 5, 6, 7 accept two or four kinds, others pass only without a
        // prescribed tax), its currency from the currency manager, and the booking-matrix rows of two account presets.
        [Fact]
        public void Buchungsart_And_Buchungsmatrix()
        {
            var art = new Buchungsart { Steuereingabe = 5 };
            // Trace for mode 5: US and VS pass, UH and VH fail.
            Assert.Equal(new[] { true, false, true, false }, new[] { "US", "UH", "VS", "VH" }.Select(art.SteauerValid));
            art.Steuereingabe = 7;
            Assert.True(new[] { "US", "UH", "VS", "VH" }.All(art.SteauerValid));
            // With no prescribed tax, a kind outside the four passes under mode 7.
            Assert.True(art.SteauerValid("XX"));
            art.Steuervorgabe = true;
            Assert.False(art.SteauerValid("XX"));

            var man = KonditionenDatabase.Open(KonditionenDatabase.NewRtdFile());
            // Sets the currency through the company's currency manager; the test expects EUR to be
            // kept as is.
            art.SetWkz(man, "EUR");
            Assert.Equal("EUR", art.Wkz);

            man.MainDevice.Execute("INSERT INTO ELBELORBuchungsmatrix (Mandant, SollKto, SollArt, HabenKto, HabenArt, OpEingabe, OpVzt, Saldovortrag, Summenvortrag, Buchungstext) "
                                   + "VALUES (1, 'S', 'S', 'S', 'S', 2, 0, 0, 0, 'Sachkonto an Sachkonto'), (1, 'S', 'S', 'S', 'S', 0, 0, 0, 0, 'ohne OP'), (1, 'D', 'D', 'S', 'S', 2, 0, 0, 0, 'Debitor')");
            // BuchungsmatrixData is found by name in the module's assembly, and its public static
            // Get is called through reflection with a null target.
            var get = typeof(Buchungsart).Assembly.GetType("belnetor.Sage100.Konditionen.Pelriro.BuchungsmatrixData").GetMethod("Get", BindingFlags.Public | BindingFlags.Static);
            var soll = new Konto { Kontonummer = "4400", Art = "S", Preset = "S" };
            var haben = new Konto { Kontonummer = "3070", Art = "S", Preset = "S" };
            // The result is read as a plain enumerable, and each row's Buchungstext is read by
            // reflection.
            var rows = ((System.Collections.IEnumerable)get.Invoke(null, new object[] { man, soll, haben, 0, 202612, false })).Cast<object>().ToList();
            Assert.Equal(new[] { "Sachkonto an Sachkonto" }, rows.Select(r => (string)r.GetType().GetProperty("Buchungstext").GetValue(r)));
        }

        // Flags are stored as -1, so the row with OpVzt and carry-forward set comes first.
        [Fact]
        public void Buchungsmatrix_FlaggedRowFirst()
        {
            var man = KonditionenDatabase.Open(KonditionenDatabase.NewRtdFile());
            // Identical rows except that "mit" has OpVzt and Saldovortrag set to -1.
            man.MainDevice.Execute("INSERT INTO ELBELORBuchungsmatrix (Mandant, SollKto, SollArt, HabenKto, HabenArt, OpEingabe, OpVzt, Saldovortrag, Summenvortrag, Buchungstext) "
                                   + "VALUES (1, 'S', 'S', 'S', 'S', 2, 0, 0, 0, 'ohne'), (1, 'S', 'S', 'S', 'S', 2, -1, -1, 0, 'mit')");
            var get = typeof(Buchungsart).Assembly.GetType("belnetor.Sage100.Konditionen.Pelriro.BuchungsmatrixData").GetMethod("Get", BindingFlags.Public | BindingFlags.Static);
            var kto = new Konto { Kontonummer = "4400", Art = "S", Preset = "S" };
            var rows = ((System.Collections.IEnumerable)get.Invoke(null, new object[] { man, kto, kto, 0, 202612, false })).Cast<object>();
            // Expects "mit" before "ohne", so the row with the flags set must be returned first.
            Assert.Equal(new[] { "mit", "ohne" }, rows.Select(r => (string)r.GetType().GetProperty("Buchungstext").GetValue(r)));
        }
    }
}
