/*
 * Drives the Wawi extension, change-log and customer-hierarchy plug-ins against per-test databases
 * from WawiDatabase, then checks the resulting rows with SQL queries. Some tests go through the
 * host command line with WawiDatabase.Run and only afterwards open a session to read back. Others
 * call macros, services and processes directly on an open company. P and Macro turn name/value
 * pairs into NamedParameters and run a macro that must not cancel. Ebene builds the tree rows the
 * drag-and-drop service takes.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Extension.RealTimeData;
using belnetor.Sage100.Wawi.Extension.RealTimeData.BusinessProcessPrint;
using belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.BusinessProcess;
using belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.KundenhierarchieGrundlagen;
using belnetor.Sage100.Wawi.Mutation;
using belnetor.Sage100.Wawi.Mutation.RealTimeData.MacroProcesses;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Wawi.Tests
{
    /// <summary>
    /// Each test copies a fresh database, so nothing written by one test is seen by another.
    /// </summary>
    public class WawiJobTests
    {
        /// <summary>
        /// Expects an even number of strings: each even index is a parameter name and the string
        /// after it is that parameter's value.
        /// </summary>
        private static NamedParameters P(params string[] pairs)
        {
            var prms = new NamedParameters();
            for (int i = 0; i < pairs.Length; i += 2) prms.Add(new NamedParameter(pairs[i], pairs[i + 1]));
            return prms;
        }

        /// <summary>
        /// Fails the test with the macro's own message as text when it cancels, so callers only
        /// ever receive the result parameters of a run that went through.
        /// </summary>
        private static NamedParameters Macro(MacroProcessBase macro, Mandant man, NamedParameters prms)
        {
            var result = macro.Run(man, prms, out var cancel, out var message);
            Assert.False(cancel, message);
            return result;
        }

        // EXT-01: stock limits for the articles EXT-A1..A2 on the storage places of site S1, warehouse EXTL, place R01
        // (picking zone K1); the deletion of the selected row removes it.
        [Fact]
        public void Lagerbestandsgrenzen_CreateAndDelete()
        {
            // The host run works on the file before any session is opened here, and exit code 0 is
            // its success.
            var file = WawiDatabase.NewFile("extension.sql");
            // Every From/To pair names a single value, so both article rows come from one site,
            // one warehouse and one place.
            Assert.Equal(0, WawiDatabase.Run(file, new[] { "belnetor.Sage100.Wawi.Extension.RealTimeData.dll" }, "macro", "Lagerbestandsgrenzen", "_Method=LagerbestandsgrenzenCreate",
                "_ArtikelVon=EXT-A1", "_ArtikelBis=EXT-A2", "_StandortVon=S1", "_StandortBis=S1", "_LagerkennungVon=EXTL", "_LagerkennungBis=EXTL", "_KurzbezeichnungVon=R01", "_KurzbezeichnungBis=R01"));
            // The session opens only after Run has returned, so it reads what the host wrote to
            // the file.
            using (var man = WawiDatabase.Open(file))
            {
                // Ordering by article number makes rows[0] the row of EXT-A1, whose ID the delete
                // below uses.
                var rows = man.MainDevice.Query<dynamic>("select ID, Artikelnummer, PlatzID, Kommissionierzone, Aktiv from abaLagerplatzBestandsgrenzen where Mandant = 1 order by Artikelnummer").ToList();
                Assert.Equal(new[] { "EXT-A1", "EXT-A2" }, rows.Select(r => (string)r.Artikelnummer).ToArray());
                // Both rows take place id 9001 and picking zone K1 from the seeded place R01.
                Assert.All(rows, r => { Assert.Equal(9001L, (long)r.PlatzID); Assert.Equal("K1", (string)r.Kommissionierzone); });

                // The ID of the EXT-A1 row goes in quoted, inside a semicolon-delimited string
                // under the selected-row key, and the query afterwards expects only EXT-A2 left.
                Macro(new MacroProcessLagerbestandsgrenzen(), man, P("_Method", "LagerbestandsgrenzenDelete", "$Me($IndexSelected).ID", ";;\"" + (long)rows[0].ID + "\";"));
                Assert.Equal(new[] { "EXT-A2" }, man.MainDevice.Query<string>("select Artikelnummer from abaLagerplatzBestandsgrenzen where Mandant = 1").ToArray());
            }
        }

        // EXT-02: in the per-user mode (property 250204305 = 2) locking periods 1..2 of 2026 for anna writes her rows with
        // sales and stock locked; unlocking with overwrite clears them; the mode is read back by GetMandantProperty.
        [Fact]
        public void Perioden_LockAndUnlockPerUser()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("extension.sql")))
            {
                // The local function builds the shared parameter set. It uses the period codes
                // 2026001 to 2026002 and one user as both range ends. Sales and stock take the
                // locked value, while purchase and production stay 0, all-users is off and
                // overwrite is -1.
                string[] Args(string method, string locked) => new[] { "_Method", method, "_PeriodeSperrenBis", "2026002", "_PeriodeEntsperrenAb", "2026001", "_Jahr", "2026", "_PeriodeVon", "2026001", "_PeriodeBis", "2026002",
                    "_BenutzerVon", "anna", "_BenutzerBis", "anna", "_GesperrtVerkauf", locked, "_GesperrtEinkauf", "0", "_GesperrtLager", locked, "_GesperrtProduktion", "0", "_AlleBenutzer", "0", "_DatenUeberschreiben", "-1" };
                // -1 is the set value of the locked flags. The query then expects periods 1 and 2,
                // both with sales and stock non-zero and purchase 0.
                Macro(new MacroProcessPeriodeSperrenEntsperren(), man, P(Args("PeriodeSperren", "-1")));
                var rows = man.MainDevice.Query<dynamic>("select Benutzer, Periode, GesperrtVerkauf, GesperrtEinkauf, GesperrtLager from abaMandantenPeriodenBenutzer where Mandant = 1 and Jahr = 2026 order by Periode").ToList();
                Assert.Equal(new[] { 1L, 2L }, rows.Select(r => (long)r.Periode).ToArray());
                Assert.All(rows, r => { Assert.Equal("anna", (string)r.Benutzer); Assert.NotEqual(0L, (long)r.GesperrtVerkauf); Assert.Equal(0L, (long)r.GesperrtEinkauf); Assert.NotEqual(0L, (long)r.GesperrtLager); });

                // Unlocking with 0 and overwrite -1 must leave no row of the company with sales or
                // stock locked.
                Macro(new MacroProcessPeriodeSperrenEntsperren(), man, P(Args("PeriodeEntsperren", "0")));
                Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from abaMandantenPeriodenBenutzer where Mandant = 1 and (GesperrtVerkauf <> 0 or GesperrtLager <> 0)"));

                // An empty _ManProp comes back filled with the stored mode, which the seed sets to
                // 2, the per-user mode.
                var mode = Macro(new MacroProcessPeriodeSperrenEntsperren(), man, P("_Method", "GetMandantProperty", "_ManProp", ""));
                Assert.Equal("2", mode.TryGetItem("_ManProp").Value);
            }
        }

        // EXT-03: the picking-zone rows of the print: the active zones K1 and K2, not the inactive K3.
        [Fact]
        public void Kommissionierzonen_ActiveZones()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("extension.sql")))
            {
                // Runs with no parameters and null as the third argument. The result carries both
                // an Error value and the row count.
                var result = new Kommissionierzonen().Run(man, new NamedParameters(), null);
                Assert.Null(result.Error);
                Assert.Equal(2, result.Count);
                // The rows are joined into one string so that a single check can show the inactive
                // zone's code is absent.
                Assert.DoesNotContain("K3", string.Join(" ", result.Select(r => r.ToString())));
            }
        }

        // MUT-01: creating the change-log trigger of the logged table reads SQL Server's catalog (systypes, INDEX_COL) and
        // builds a trigger with cursors: the run stops at the T-SQL stand-in there and the table stays inactive.
        [Fact]
        public void Trigger_CreateStopsAtCatalog()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("mutation.sql")))
            {
                bool cancel = false; string message = null;
                // ThrowsAny accepts any exception type, and a message naming systypes shows the
                // run reached the catalog query.
                var ex = Assert.ThrowsAny<Exception>(() => MutationManager.CreateTrigger(man, false, "ELBELORLagerorte", true, ref cancel, ref message));
                Assert.Contains("systypes", ex.Message);
                // Aktiv stays 0, so a failed trigger creation does not mark the table as logged.
                Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select Aktiv from abaMutTabellen where Tabelle = 'ELBELORLagerorte'"));
            }
        }

        // MUT-02: confirming the trigger messages marks both open ones (0 and NULL) as confirmed by the user.
        [Fact]
        public void TriggerMeldungen_Confirmed()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("mutation.sql")))
            {
                // The seed holds two trigger messages, one with IstBestaetigt 0 and one with NULL.
                // Both must end with -1 and the session user.
                MutationManager.SetTriggerMeldungenBestaetigt(man);
                var rows = man.MainDevice.Query<dynamic>("select IstBestaetigt, BenutzerBestaetigt from abaMutProtokollTrigger").ToList();
                Assert.Equal(2, rows.Count);
                Assert.All(rows, r => { Assert.Equal(-1L, (long)r.IstBestaetigt); Assert.Equal(HostSession_User, (string)r.BenutzerBestaetigt); });
            }
        }

        /// <summary>
        /// The user WawiDatabase.Open signs in with, which is therefore the expected confirming
        /// user.
        /// </summary>
        private const string HostSession_User = RenlarexHost.HostSession.DefaultUser;

        // MUT-03: the log form's preferences: what is written (table, key) is read back.
        [Fact]
        public void Informationen_WriteThenRead()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("mutation.sql")))
            {
                // Writing uses _Parameter1 Schreiben with TabelleVon and pSchluessel. Reading with
                // Lesen returns the same values under the names _Tabelle and _Primaerschluessel.
                Macro(new MacroProcessGetSetInformationen(), man, P("_Parameter1", "Schreiben", "TabelleVon", "ELBELORLagerorte", "pSchluessel", "Lagerkennung"));
                var result = Macro(new MacroProcessGetSetInformationen(), man, P("_Parameter1", "Lesen"));
                Assert.Equal("ELBELORLagerorte", result.TryGetItem("_Tabelle").Value);
                Assert.Equal("Lagerkennung", result.TryGetItem("_Primaerschluessel").Value);
            }
        }

        // KH-01: the hierarchy statistics of December 2026 for Zentrale Z1 / Kontor K1 collect customer D100's invoice lines
        // of KH-A1 into the statistics table.
        [Fact]
        public void Statistik_CollectsHierarchyLines()
        {
            var file = WawiDatabase.NewFile("kundenhierarchie.sql");
            // First run: main period set and comparison off (0). The ranges A to ZZZ take in all
            // of the seed's articles, groups and customers, and only Zentrale Z1 and Kontor K1 are
            // given.
            Assert.Equal(0, WawiDatabase.Run(file, new[] { "belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.dll" }, "process", "KundenhierarchieStatistikBusinessProcess",
                "pArtikelnummerVon=A", "pArtikelnummerBis=ZZZ", "pArtikelgruppeVon=A", "pArtikelgruppeBis=ZZZ", "pKundeVon=A", "pKundeBis=ZZZ", "pKundengruppeVon=A", "pKundengruppeBis=ZZZ",
                "pDatumVon=2026-12-01", "pDatumBis=2026-12-31", "pMitVergleichsdatum=0", "pVergleichsdatumVon=2025-12-01", "pVergleichsdatumBis=2025-12-31",
                "pZentraleInt=", "pZentrale=Z1", "pKontor=K1", "pKundenbereich=", "pConnId=0", "pUebertragungAuf=0", "pKunde=", "pKundengruppe="));
            using (var man = WawiDatabase.Open(file))
            {
                var rows = man.MainDevice.Query<dynamic>("select Kunde, Artikelnummer, Zentrale, Kontor from tabaKundenhierarchieStatistik where Mandant = 1").ToList();
                Assert.NotEmpty(rows);
                // Every row has the same customer, article and hierarchy path.
                Assert.All(rows, r => { Assert.Equal("D100", (string)r.Kunde); Assert.Equal("KH-A1", (string)r.Artikelnummer); Assert.Equal("Z1", (string)r.Zentrale); Assert.Equal("K1", (string)r.Kontor); });
            }

            // the comparison period (December 2025) alone, no main period: customer D200's invoice of that month stays out
            file = WawiDatabase.NewFile("kundenhierarchie.sql");
            // Two invoices are added before the second run: one for D100 under K1/Z1 and one for
            // D200 under K2/Z2. Each has one position line and one sales statistics row.
            using (var man = WawiDatabase.Open(file))
                man.MainDevice.GenericConnection.ExecuteNonQuery("INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegdatum, A0Empfaenger, USER_Kunde, USER_Kontor, USER_Zentrale, USER_intZentrale) VALUES (1, 7103, 'VFR', '2025-12-03', 'D100', 'D100', 'K1', 'Z1', ''), (1, 7104, 'VFR', '2025-12-05', 'D200', 'D200', 'K2', 'Z2', '');"
                    + " INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, Artikelgruppe, Menge, MengeVKUmrechnung, MengeVKEinheit, MengeVKNKS, MengeBasiseinheit, MengeBasisNKS) VALUES (1, 7103, 7203, 'KH-A1', 'G1', 3, 1, 'Stk', 0, 'Stk', 0), (1, 7104, 7204, 'KH-A1', 'G1', 4, 1, 'Stk', 0, 'Stk', 0);"
                    + " INSERT INTO ELBELORStatVK (Mandant, BelPosId, Kunde, Kundengruppe, Artikel, Menge, Umsatz) VALUES (1, 7203, 'D100', 'KG1', 'KH-A1', 3, 7.50), (1, 7204, 'D200', 'KG1', 'KH-A1', 4, 10.00)");
            // Second run: main dates are empty, the comparison flag is -1, and the customer range
            // is narrowed to D100, so the D200 invoice must not show up.
            Assert.Equal(0, WawiDatabase.Run(file, new[] { "belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.dll" }, "process", "KundenhierarchieStatistikBusinessProcess",
                "pArtikelnummerVon=A", "pArtikelnummerBis=ZZZ", "pArtikelgruppeVon=A", "pArtikelgruppeBis=ZZZ", "pKundeVon=D100", "pKundeBis=D100", "pKundengruppeVon=A", "pKundengruppeBis=ZZZ",
                "pDatumVon=", "pDatumBis=", "pMitVergleichsdatum=-1", "pVergleichsdatumVon=2025-12-01", "pVergleichsdatumBis=2025-12-31",
                "pZentraleInt=", "pZentrale=Z1", "pKontor=K1", "pKundenbereich=", "pConnId=0", "pUebertragungAuf=0", "pKunde=", "pKundengruppe="));
            using (var man = WawiDatabase.Open(file))
            {
                var kunden = man.MainDevice.Query<string>("select Kunde from tabaKundenhierarchieStatistik where Mandant = 1").ToList();
                Assert.NotEmpty(kunden);
                // Every collected row belongs to D100.
                Assert.All(kunden, k => Assert.Equal("D100", k));
            }
        }

        // KH-02: copying the hierarchy from the addresses onto the documents gives both invoices Z9 / K9 / I9.
        [Fact]
        public void AufBelegeUebertragen_CopiesAddressHierarchy()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("kundenhierarchie.sql")))
            {
                // Runs with no parameters. The seed's invoices 7101 and 7102 take Z9/K9/I9 from
                // their addresses.
                Macro(new AufBelegeUebertragenMakro(), man, new NamedParameters());
                var rows = man.MainDevice.Query<dynamic>("select USER_Zentrale, USER_Kontor, USER_intZentrale from ELBELORVKBelege where Mandant = 1 and BelID in (7101, 7102)").ToList();
                Assert.Equal(2, rows.Count);
                Assert.All(rows, r => { Assert.Equal("Z9", (string)r.USER_Zentrale); Assert.Equal("K9", (string)r.USER_Kontor); Assert.Equal("I9", (string)r.USER_intZentrale); });
            }
        }

        // KH-03: removing the Kontor K9 from the hierarchy clears the hierarchy fields of its addresses; an unknown level
        // changes nothing.
        [Fact]
        public void AusHierarchieEntfernen_ClearsLevel()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("kundenhierarchie.sql")))
            {
                // Irgendwas is not a known level, so address 7001 keeps its Kontor K9.
                Macro(new AusHierarchieEntfernenMakro(), man, P("_Ebene", "Irgendwas", "_IntZentrale", "", "_Zentrale", "", "_Kontor", "K9", "_Kundenbereich", "", "_Adressnummer", ""));
                Assert.Equal("K9", man.MainDevice.QueryFirstOrDefault<string>("select USER_Kontor from ELBELORAdressen where Mandant = 1 and Adresse = 7001"));
                // With level Kontor and Kontor K9, address 7001 loses its Kontor, Zentrale and
                // internal Zentrale.
                Macro(new AusHierarchieEntfernenMakro(), man, P("_Ebene", "Kontor", "_IntZentrale", "", "_Zentrale", "", "_Kontor", "K9", "_Kundenbereich", "", "_Adressnummer", ""));
                var row = man.MainDevice.QueryFirstOrDefault<dynamic>("select USER_Kontor, USER_Zentrale, USER_intZentrale, USER_Kunde from ELBELORAdressen where Mandant = 1 and Adresse = 7001");
                Assert.Null((string)row.USER_Kontor);
                Assert.Null((string)row.USER_Zentrale);
                Assert.Null((string)row.USER_intZentrale);
            }
        }

        /// <summary>
        /// Builds a tree row holding every column the drag-and-drop service reads. An address
        /// number of 0 gives an empty customer number, and any other number gives D100. The
        /// arguments are in this order: level, customer area, Kontor, Zentrale, internal Zentrale.
        /// </summary>
        private static Row Ebene(string ebene, string kundenbereich, string kontor, string zentrale, string intZentrale, int adresse = 0)
        {
            var row = new Row();
            // Each column is filled once, in this fixed order, and the match codes, group, flag
            // and parent stay empty.
            foreach (var (name, value) in new (string, object)[] { ("Adressnummer", adresse), ("Ebene", ebene), ("Kundennummer", adresse == 0 ? "" : "D100"), ("KundeMatchcode", ""),
                         ("intZentrale", intZentrale), ("Zentrale", zentrale), ("Kontor", kontor), ("Kundenbereich", kundenbereich), ("Gruppe", ""), ("KontorMatchcode", ""),
                         ("KundenbereichMatchcode", ""), ("ZentraleMatchcode", ""), ("intZentraleMatchcode", ""), ("activeFlag", ""), ("Parent", "") })
                row.Fill(name, value);
            return row;
        }

        // KH-04: dropping customer D100 on the customer area B2 of Kontor K2 moves its address there; a customer takes no sub-levels,
        // a Kontor does not go into a customer area, levels of different kinds do not move together and copying is refused.
        [Fact]
        public void DragDrop_MovesAndRefusesByLevel()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("kundenhierarchie.sql")))
            {
            var service = new KundenhierarchieDragDropService();
            var kunde = Ebene("Kunde", "D100", "K9", "Z9", "I9", 7001);
            var bereich = Ebene("Kundenbereich", "B2", "K2", "Z2", "I2");
            // Moves the customer row onto customer area B2 under K2/Z2/I2. The returned source row
            // carries the new Kontor and Zentrale.
            var ok = service.Drop(new TreeDragDropRequest { DragDropType = DragDropType.Move, TargetRow = bereich, SourceRows = new RowSet { kunde } });
            Assert.True(ok.Success, ok.Error);
            Assert.Equal("K2", ok.SourceRows[0].GetValue<string>("Kontor"));
            Assert.Equal("Z2", ok.SourceRows[0].GetValue<string>("Zentrale"));

            // A customer row is refused as the target of a customer area.
            Assert.False(service.Drop(new TreeDragDropRequest { DragDropType = DragDropType.Move, TargetRow = kunde, SourceRows = new RowSet { bereich } }).Success);
            // A Kontor row is refused when dropped into a customer area.
            Assert.False(service.Drop(new TreeDragDropRequest { DragDropType = DragDropType.Move, TargetRow = bereich, SourceRows = new RowSet { Ebene("Kontor", "", "K3", "Z2", "I2") } }).Success);
            // Source rows of different levels are refused together, even onto a Kontor.
            Assert.False(service.Drop(new TreeDragDropRequest { DragDropType = DragDropType.Move, TargetRow = Ebene("Kontor", "", "K2", "Z2", "I2"), SourceRows = new RowSet { kunde, bereich } }).Success);
            // Copy is refused even for a drop that a move would allow.
            Assert.False(service.Drop(new TreeDragDropRequest { DragDropType = DragDropType.Copy, TargetRow = bereich, SourceRows = new RowSet { kunde } }).Success);
            // After the refused drops, the address still holds the values of the first move, so
            // none of the refusals changed it.
            var adresse = man.MainDevice.QueryFirstOrDefault<dynamic>("select USER_Kunde, USER_Kontor, USER_Zentrale, USER_intZentrale from ELBELORAdressen where Mandant = 1 and Adresse = 7001");
            Assert.Equal(new[] { "B2", "K2", "Z2", "I2" }, new[] { (string)adresse.USER_Kunde, (string)adresse.USER_Kontor, (string)adresse.USER_Zentrale, (string)adresse.USER_intZentrale });
            }
        }

        // KH-04: dropping customer D100 outside every level takes its address out of the hierarchy
        [Fact]
        public void DragDrop_KundeOutOfHierarchy_ClearsItsAddress()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("kundenhierarchie.sql")))
            {
                // A target row whose level and codes are all empty stands for a place outside
                // every level.
                var ok = new KundenhierarchieDragDropService().Drop(new TreeDragDropRequest { DragDropType = DragDropType.Move, TargetRow = Ebene("", "", "", "", ""), SourceRows = new RowSet { Ebene("Kunde", "D100", "K9", "Z9", "I9", 7001) } });
                Assert.True(ok.Success, ok.Error);
                Assert.Null(man.MainDevice.QueryFirstOrDefault<string>("select USER_Kontor from ELBELORAdressen where Mandant = 1 and Adresse = 7001"));
            }
        }

        // PZA-01 (app 91), MUT-04 (app 96), KH-05 (app 55): the licence edits end at the licence library's refusal (the
        // calls return without a message, the licence read behind each edit is refused).
        [Fact]
        public void Licences_AreRefused()
        {
            using (var man = WawiDatabase.Open(WawiDatabase.NewFile("mutation.sql")))
            {
                // Each of the three licence-edit calls returns an empty string.
                Assert.Equal(string.Empty, new belnetor.Sage100.Pelriro.Zahlungsavis.RealTimeData.AppLibrarySecurity().Run(man, "SecurityLicenseEdit"));
                Assert.Equal(string.Empty, new belnetor.Sage100.Wawi.Mutation.RealTimeData.AppLibraryCallSecurity().Run(man, "SecurityLicenseEdit"));
                Assert.Equal(string.Empty, new belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.AppLibraryCalls.AppLibraryCallSecurity().Run(man, "SecurityLicenseEdit"));
                // App number, name and revision for each licence read. Each read gets its own
                // ApplicationStateInfo, which must collect at least one error.
                foreach (var (app, name, rev) in new[] { ((short)91, "Buchungsassistent", (short)2), ((short)96, "Mutation", (short)1), ((short)55, "Kundenhierarchie", (short)1) })
                {
                    var errors = new ApplicationStateInfo();
                    belnetor.Sage100.Integration.Security.GetLicense(man, app, name, rev, false, false, true, errors);
                    Assert.NotEqual(0, errors.Count);
                }
            }
        }
    }
}
