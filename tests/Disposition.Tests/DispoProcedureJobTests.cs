/*
 * Tests macros and business processes that run through the cockpit's stored procedures, each on a
 * fresh 053 database with the procedure script seeded on top. Open builds that database; Macro
 * finds a macro class by its simple name in the disposition assembly, fills its named parameters
 * from "name=value" strings and runs it, handing cancel and message back through out parameters.
 * Each test then reads the resulting tables with Dapper on the company's main connection and
 * checks the numbers.
 */
using System;
using System.Linq;
using Dapper;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Disposition.Tests
{
    /// <summary>053's jobs that run through the cockpit's own procedures (052/053 sql/abaProcDis.sql), on
    /// data/dispo-053-procs.sql over the 053 seeds.</summary>
    public class DispoProcedureJobTests
    {
        /// <summary>
        /// The procedure script is seeded onto this copy only, so the shared 053 template stays
        /// without it.
        /// </summary>
        private static Mandant Open()
        {
            var file = DispoDatabase.NewFile053();
            RenlarexHost.HostSession.Seed(file, new[] { DispoDatabase.Data("dispo-053-procs.sql") });
            return DispoDatabase.Open(file);
        }

        private static NamedParameters Macro(Mandant man, string cls, out bool cancel, out string message, params string[] pairs)
        {
            // Single throws when no macro class or more than one carries the name, so a renamed
            // class fails the test here.
            var type = typeof(belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisArtikelGraph).Assembly.GetTypes()
                .Single(t => t.Name == cls && typeof(MacroProcessBase).IsAssignableFrom(t));
            var prms = new NamedParameters();
            // Each pair is split at its first '=', so "_Method=a=b" gives the name "_Method" and
            // the value "a=b"; a pair without '=' makes IndexOf return -1 and Substring throw.
            prms.AddRange(pairs.Select(p => new NamedParameter(p.Substring(0, p.IndexOf('=')), p.Substring(p.IndexOf('=') + 1))));
            // CreateInstance with nonPublic true also reaches macro classes whose parameterless
            // constructor is not public.
            return ((MacroProcessBase)Activator.CreateInstance(type, true)).Run(man, prms, out cancel, out message);
        }

        // DISPO-08: the cockpit opens a session of the user's rows from the statistics (abaProcDisStartSession) when none
        // is changed; the turnover priority of 2026 ranks the flour (500 kg issued) before the loaf (20) and is cleared
        // again; filling up the variants orders the flour's variant 1 by its proposal, 75 kg = 3 sacks.
        [Fact]
        public void Session_Prioritaet_VariantenAuffuellen()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.RealConnection();
                Macro(man, "DispoArtikelStatBenutzerVariantenAuffuellen", out var cancel, out var msg, "_Benutzer=sa", "_Standort=ohne", "_Artikelnummer=D-100");
                Assert.False(cancel, msg);
                // Variant 1 of the flour: 75 base units over 3 purchase units means 25 kg per
                // sack.
                var v1 = conn.QuerySingle("select Disponieren, DisponierenEKME, IstGeaendert from abaDisArtikelStatistikBenutzer where Artikelnummer = 'D-100' and AuspraegungID = 1");
                Assert.Equal(75m, Convert.ToDecimal(v1.Disponieren));
                Assert.Equal(3m, Convert.ToDecimal(v1.DisponierenEKME));
                // IstGeaendert holds -1 for true, so the filled-up row counts as changed.
                Assert.Equal(-1, Convert.ToInt32(v1.IstGeaendert));

                // Clearing every changed flag lets the session process open a new session from the
                // statistics; priority 5 on all statistics rows gives the clear step something to
                // reset later.
                conn.Execute("update abaDisArtikelStatistikBenutzer set IstGeaendert = 0; update abaDisArtikelStatistik set Prioritaet = 5");
                var process = new belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisArtikelStatistikBenutzer()
                    .Run(man, new NamedParameters(), new RowSet(), null, null);
                Assert.Null(process.ErrorMessage);
                // The new session holds exactly both articles for user sa, in article order.
                Assert.Equal(new[] { "D-100", "D-200" }, conn.Query<string>("select Artikelnummer from abaDisArtikelStatistikBenutzer where Benutzer = 'sa' order by Artikelnummer").ToArray());

                // Periods 2026001 to 2026012 span all of 2026; with 500 kg flour issued against 20
                // loaves, D-100 ranks 1 and D-200 ranks 2.
                Macro(man, "DispoArtikelStatBenutzerPriorität", out cancel, out msg, "_Method=DispoArtikelStatBenutzerPrioritätSetzen", "_PeriodeVon=2026001", "_PeriodeBis=2026012");
                Assert.False(cancel, msg);
                Assert.Equal(new[] { 1, 2 }, conn.Query<int>("select Prioritaet from abaDisArtikelStatistikBenutzer order by Artikelnummer").ToArray());
                Macro(man, "DispoArtikelStatBenutzerPriorität", out cancel, out msg, "_Method=DispoArtikelStatBenutzerPrioritätLoeschen");
                // This reads the statistics table, not the user rows: a maximum of 0 shows that
                // every priority there, including the 5 set above, was cleared.
                Assert.Equal(0, conn.QuerySingle<int>("select max(Prioritaet) from abaDisArtikelStatistik"));
            }
        }

        // DISPO-09: "main supplier" gives the flour's row the supplier's purchase data and makes L-100 the variant's main
        // supplier; the changed row's planning cycle and minimum stock are written back to the master data.
        [Fact]
        public void SetHauptlieferant_AndStammdatenUpdate()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.RealConnection();
                // Blanks row 1's supplier data so the values checked below can only come from the
                // macro, and sets the cycle 14 and minimum stock 40 that the master-data update
                // must carry over.
                conn.Execute("update abaDisArtikelStatistikBenutzer set Lieferant = null, Bestellnummer = null, EinzelpreisBasisME = null, Planungszyklus = 14, Mindestbestand = 40 where RecordId = 1");
                Macro(man, "DispoSetLieferant", out var cancel, out var msg, "_Method=SetHauptlieferant", "_Artikelnummer=D-100", "_AuspraegungId=0", "_Standort=ohne", "_Lieferant=L-100", "_Menge=0");
                Assert.False(cancel, msg);
                var row = conn.QuerySingle("select Lieferant, LieferantMatchcode, Bestellnummer, MindestestellmengeBasisME, EinzelpreisBasisME from abaDisArtikelStatistikBenutzer where RecordId = 1");
                Assert.Equal("Muehle Nord", (string)row.LieferantMatchcode);
                Assert.Equal("MN-550", (string)row.Bestellnummer);
                Assert.Equal(100m, Convert.ToDecimal(row.MindestestellmengeBasisME));   // 4 sacks of 25 kg
                Assert.Equal(0.5m, Convert.ToDecimal(row.EinzelpreisBasisME));
                // Besides filling the planning row, the macro writes L-100 as main supplier into
                // the variant master data.
                Assert.Equal("L-100", conn.QuerySingle<string>("select Hauptlieferant from ELBELORArtikelVarianten where Artikelnummer = 'D-100' and AuspraegungID = 0"));

                Macro(man, "DispoStammdatenUpdate", out cancel, out msg, "_Benutzer=sa");
                Assert.False(cancel, msg);
                // The planning cycle lands in abaDisArtikel per variant, the minimum stock in
                // abaDisArtikelStatistik per article.
                Assert.Equal(14, conn.QuerySingle<int>("select Planungszyklus from abaDisArtikel where Artikelnummer = 'D-100' and AuspraegungID = 0"));
                Assert.Equal(40m, conn.QuerySingle<decimal>("select Mindestbestand from abaDisArtikelStatistik where Artikelnummer = 'D-100'"));
            }
        }

        // DISPO-14: the article graph (DisArtikelGraph) holds the flour's future stock per date with the plan due and the
        // safety quantity; the plan usage (DisPlanVerwendung) shows the loaf's plan of 100 needing 60 kg flour.
        [Fact]
        public void ArtikelGraph_AndPlanVerwendung()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.RealConnection();
                // The drilldown keys carry article, variant, location and, in key 6, the
                // connection id 7 under which the graph rows are written.
                var drill = new DrilldownInformation();
                drill.Keys.ParentKey1 = new DrilldownKey { Value = "D-100" }; drill.Keys.ParentKey2 = new DrilldownKey { Value = "0" };
                drill.Keys.ParentKey4 = new DrilldownKey { Value = "ohne" }; drill.Keys.ParentKey6 = new DrilldownKey { Value = "7" };
                Assert.Null(new belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisArtikelGraph().Run(man, new NamedParameters(), new RowSet(), drill, null).ErrorMessage);
                // ConnID keeps this call's rows apart in the shared graph table; ordering by Datum
                // gives the stock before and after the plan is due.
                var graph = conn.Query("select Bestand, Plan, SicherheitsMenge from abaDisArtikelGraph where ConnID = 7 order by Datum").ToList();
                // 175 kg in stock falls by the plan's 60 kg to 115 on the second date.
                Assert.Equal(new[] { 175m, 115m }, graph.Select(g => (decimal)Convert.ToDecimal(g.Bestand)).ToArray());
                Assert.Equal(60m, Convert.ToDecimal(graph[1].Plan));
                Assert.Equal(50m, Convert.ToDecimal(graph[1].SicherheitsMenge));

                // The plan usage takes its inputs as named parameters instead of drilldown keys,
                // with ConnID 8 keeping its rows apart from the graph's 7.
                var prms = new NamedParameters { new NamedParameter("ConnID", "8"), new NamedParameter("Artikelnummer", "D-100"),
                                                 new NamedParameter("AuspraegungID", "0"), new NamedParameter("Standort", "ohne") };
                Assert.Null(new belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisPlanVerwendung().Run(man, prms, new RowSet(), null, null).ErrorMessage);
                var use = conn.QuerySingle("select VerwendetIn, PlanMengeBasis, BedarfMengeBasis from abaDisPlanVerwendung where ConnID = 8");
                Assert.Equal("D-200", (string)use.VerwendetIn);
                // 60 kg for a plan of 100 loaves is 0.6 kg of flour per loaf on the list the plan
                // uses.
                Assert.Equal(60m, Convert.ToDecimal(use.BedarfMengeBasis));
            }
        }
            // The planning run's resource switch (003 RessSwitchManager) takes the loaf's other released resource list 2
        // (0.7 kg flour) as template, not the list 1 it runs on (abaProcDisAutoDispoPpsSwitchAuftraegeTemplate).
        [Fact]
        public void SwitchTemplate_OtherReleasedResourceList()
        {
            using (var man = Open())
            {
                var conn = man.MainDevice.RealConnection();
                // Adds the loaf's resource list 2 with status 'G' and lot range 1 to 10000, next
                // to list 1 from the seed.
                conn.Execute("insert into ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, [Status], Bezeichnung1, Matchcode, LosVon, LosBis) values (1, 'D-200', '2', 0, 'G', 'Brot 2', 'Brot', 1, 10000)");
                // Its single material line of 0.7 flour tells this list apart from list 1 in the
                // asserts.
                conn.Execute("insert into ELBELORPpsRessourcenPositionen (Mandant, Artikelnummer, Variante, AuspraegungIDKopf, Position, RessourceTyp, RessourceNummer, AuspraegungID, Menge) values (1, 'D-200', '2', 0, 1, 'MA', 'D-100', 0, 0.7)");
                // Asks for the template of D-200 variant 0 while running on list "1"; the result
                // must be the other list, 2.
                var template = belnetor.Disposition.AutoDispoData.GetSwitchAuftraegTemplate(conn, man.MainDevice.RealTransaction(), 1, "D-200", 0, "1");
                Assert.Equal("D-200", template.Artikelnummer);
                Assert.Equal("2", template.Variante);
                var material = Assert.Single(template.SubItems);
                Assert.Equal("D-100", material.Artikelnummer);
                Assert.Equal(0.7m, material.Menge);
                // For the flour no template comes back, so the lookup yields null rather than the
                // list it runs on.
                Assert.Null(belnetor.Disposition.AutoDispoData.GetSwitchAuftraegTemplate(conn, man.MainDevice.RealTransaction(), 1, "D-100", 0, "1"));
            }
        }
    }
}
