using System;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Disposition.Tests
{
    /// <summary>The jobs of 053 (the disposition cockpit's macros, library calls, screens' processes and data services),
    /// started as the host runner starts them.</summary>
    public class Dispo053JobTests
    {
        private static readonly System.Reflection.Assembly Rtd = typeof(belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisArtikelGraph).Assembly;

        /// <summary>Runs a macro of 053 by its class name as the runner's "macro" command does.</summary>
        private static NamedParameters Macro(Mandant man, string cls, out bool cancel, out string message, params string[] pairs)
        {
            var type = Rtd.GetTypes().Single(t => t.Name == cls && typeof(MacroProcessBase).IsAssignableFrom(t));
            var prms = new NamedParameters();
            prms.AddRange(pairs.Select(p => new NamedParameter(p.Substring(0, p.IndexOf('=')), p.Substring(p.IndexOf('=') + 1))));
            return ((MacroProcessBase)Activator.CreateInstance(type, true)).Run(man, prms, out cancel, out message);
        }

        // DISPO-04: the user's changed planning row of the loaf becomes a production order (052 FaBuildEngine through
        // the macro ProduktionsauftragErstellen): quantity, location; the row is done and the result written.
        [Fact]
        public void ProduktionsauftragErstellen_CreatesProductionOrder()
        {
            using (var man = DispoDatabase.Open053())
            {
                var result = Macro(man, "ProduktionsauftragErstellen", out var cancel, out var msg, "_Method=ProduktionsauftragErstellenExecute",
                    "_MitUnterbaugruppen=0", "_Losgroesse=0", "_Einlasten=0", "_Kapazitaetsbelegung=0", "_FertigungsauftragModus=0");
                Assert.False(cancel, msg);
                Assert.Equal("1", result.TryGetItem("_AnzahlBelege").Value);
                var conn = man.MainDevice.RealConnection();
                var fa = conn.QuerySingle("select BelID, Artikelnummer, Sollmenge, USER_Standort from ELBELORPpsFaBelege where Mandant = 1");
                Assert.Equal("D-200", (string)fa.Artikelnummer);
                Assert.Equal(100m, Convert.ToDecimal(fa.Sollmenge));
                Assert.Equal("ohne", (string)fa.USER_Standort);
                Assert.Equal(fa.BelID.ToString(), conn.QuerySingle<string>("select HauptId from abaDisDisponierenResult where Mandant = 1"));
                Assert.Equal(0m, conn.QuerySingle<decimal>("select Disponieren from abaDisArtikelStatistikBenutzer where Artikelnummer = 'D-200'"));
            }
        }

        // DISPO-03 (delete): the macro DispoStapel removes the lines of stack ST-7 with their causers of Dispositionsart 0
        // (the one of kind 1 is kept), then the stack; stack ST-8 stays as it is.
        [Fact]
        public void DispoStapelLoeschen_RemovesLinesCausersAndStack()
        {
            var file = DispoDatabase.NewFile053();
            RenlarexHost.HostSession.Seed(file, new[] { DispoDatabase.Data("dispo-053-stapel.sql") });
            using (var man = DispoDatabase.Open(file))
            {
                Macro(man, "DispoStapel", out var cancel, out var msg, "_Method=DispoStapelLoeschen", "_Dispostapel=ST-7");
                Assert.False(cancel, msg);
                var conn = man.MainDevice.RealConnection();
                Assert.Equal(new[] { "ST-8" }, conn.Query<string>("select Stapelkennung from ELBELORDispoStapel where Mandant = 1").ToArray());
                Assert.Equal(new[] { 801 }, conn.Query<int>("select ID from ELBELORDispostapelPositionen where Mandant = 1").ToArray());
                Assert.Equal(new[] { "701:1", "801:0" }, conn.Query("select DispoPosID, Dispositionsart from ELBELORDispoStapelPositionenVerursacher where Mandant = 1 order by DispoPosID")
                    .Select(v => v.DispoPosID + ":" + v.Dispositionsart).ToArray());
            }
        }

        // DISPO-05: the flour's framework quantity (2000 kg = 80 sacks) becomes a purchase framework contract with its
        // first planned call-off and the contract's purchase document (052 RahmenvertragBuildEngine, macro RahmvertragEinkaufErstellen).
        [Fact]
        public void RahmvertragEinkaufErstellen_CreatesFrameworkContract()
        {
            using (var man = DispoDatabase.Open053())
            {
                var conn = man.MainDevice.RealConnection();
                foreach (var sql in System.IO.File.ReadAllText(DispoDatabase.Data("dispo-053-rahmen.sql")).Split(new[] { "\nGO" }, StringSplitOptions.RemoveEmptyEntries))
                    if (sql.Contains("UPDATE")) conn.Execute(sql.Substring(sql.IndexOf("UPDATE")));
                var result = Macro(man, "RahmvertragEinkaufErstellen", out var cancel, out var msg);
                Assert.False(cancel, msg);
                Assert.Equal("1", result.TryGetItem("_AnzahlBelege").Value);
                var rv = conn.QuerySingle("select Id, Typ, Kto, Rahmenmenge, Rahmenpreis, USER_Standort from ELBELORRahmenvertrag where Mandant = 1 and Artikelnummer = 'D-100'");
                Assert.Equal("EK", (string)rv.Typ);
                Assert.Equal("L-100", (string)rv.Kto);
                Assert.Equal(80m, Convert.ToDecimal(rv.Rahmenmenge));
                Assert.Equal("ohne", (string)rv.USER_Standort);
                Assert.Equal(new DateTime(2027, 2, 1), conn.QuerySingle<DateTime>("select Datum from ELBELORRahmenvertragPositionen where RahmenId = @Id", new { Id = (long)rv.Id }));
                Assert.Equal("L-100", conn.QuerySingle<string>("select A0Empfaenger from KHKEKBelege where Mandant = 1"));
                // the contract line is entered in the supplier's sacks: 80 Sack = 2000 kg
                var pos = conn.QuerySingle("select Mengeneinheit, Menge, MengeBasis from KHKEKBelegePositionen where Mandant = 1 and Artikelnummer = 'D-100'");
                Assert.Equal("Sack", (string)pos.Mengeneinheit);
                Assert.Equal(80m, Convert.ToDecimal(pos.Menge));
                Assert.Equal(2000m, Convert.ToDecimal(pos.MengeBasis));
                Assert.Equal(rv.Id.ToString(), conn.QuerySingle<string>("select HauptId from abaDisDisponierenResult where Mandant = 1"));
            }
        }

        // DISPO-06: the loaf's planning row becomes a sales document to the location's default customer (052
        // VerkaufsbelegBuildEngine, macro class VerkaufsbelegErstellen): one position of 100 pieces on the row's date.
        [Fact]
        public void VerkaufsbelegErstellen_CreatesSalesDocument()
        {
            using (var man = DispoDatabase.Open053())
            {
                var result = Macro(man, "VerkaufsbelegErstellen", out var cancel, out var msg, "_Belegkennzeichen=VVA");
                Assert.False(cancel, msg);
                Assert.Equal("1", result.TryGetItem("_AnzahlBelege").Value);
                var conn = man.MainDevice.RealConnection();
                var beleg = conn.QuerySingle("select BelID, Belegkennzeichen, A0Empfaenger, USER_Standort from KHKVKBelege where Mandant = 1");
                Assert.Equal("D-500", (string)beleg.A0Empfaenger);
                Assert.Equal("ohne", (string)beleg.USER_Standort);
                var pos = conn.QuerySingle("select Artikelnummer, MengeBasis, Liefertermin from KHKVKBelegePositionen where BelID = @BelID", new { BelID = (long)beleg.BelID });
                Assert.Equal("D-200", (string)pos.Artikelnummer);
                Assert.Equal(100m, Convert.ToDecimal(pos.MengeBasis));
                Assert.Equal(0m, conn.QuerySingle<decimal>("select Disponieren from abaDisArtikelStatistikBenutzer where Artikelnummer = 'D-200'"));
            }
        }

        // DISPO-07: the sales plan's months from the start date on are recalculated as the same month of the year before
        // times the growth factor (052 AbsatzplanManager, macro AbsatzplanCalculate); earlier months stay.
        [Fact]
        public void AbsatzplanCalculate_GrowthOnLastYear()
        {
            using (var man = DispoDatabase.Open053())
            {
                Macro(man, "AbsatzplanCalculate", out var cancel, out var msg, "pPlanID=71", "pPlannummer=P-BROT", "pWachstumsfaktor=1.1", "pDatumBeginn=2027-01-01");
                Assert.False(cancel, msg);
                var rows = man.MainDevice.RealConnection().Query("select PlanPosID, MengeBasis0, MengeBasis1 from ELBELORArtikelplanungPositionen where PlanID = 71 order by PlanPosID").ToList();
                Assert.Equal(new[] { 200m, 180m, 220m, 198m }, rows.Select(r => (decimal)Convert.ToDecimal(r.MengeBasis0)).ToArray());
                Assert.Equal(0m, Convert.ToDecimal(rows[2].MengeBasis1));
            }
        }

        // DISPO-08: editing a user's planning row: the purchase recalculation of 200 kg in sacks (052 DispoCalculator,
        // macro DispoArtikelStatBenutzerCalculate) gives the prices per unit and the total of 8 sacks; "set to order"
        // copies the proposal into the quantity to order (macro DispoArtikelStatBenutzerDisponierenSetzen).
        [Fact]
        public void DispoArtikelStatBenutzer_CalculateAndSetDisponieren()
        {
            using (var man = DispoDatabase.Open053())
            {
                var result = Macro(man, "DispoArtikelStatBenutzerCalculate", out var cancel, out var msg, "_RecordId=1", "_Benutzer=sa", "_Disponieren=200", "_Bereich=EK", "_Field=DisponierenEKME");
                Assert.False(cancel, msg);
                Assert.Equal(0.5m, decimal.Parse(result.TryGetItem("_EinzelpreisBasisME").Value, System.Globalization.CultureInfo.InvariantCulture));
                Assert.Equal(100m, decimal.Parse(result.TryGetItem("_Gesamtpreis").Value, System.Globalization.CultureInfo.InvariantCulture));
                Assert.Equal(100m, decimal.Parse(result.TryGetItem("_SummeGesamtpreis").Value, System.Globalization.CultureInfo.InvariantCulture));

                Macro(man, "DispoArtikelStatBenutzerDisponierenSetzen", out cancel, out msg, "_RecordId=1");
                Assert.False(cancel, msg);
                Assert.Equal(160m, man.MainDevice.RealConnection().QuerySingle<decimal>("select Disponieren from abaDisArtikelStatistikBenutzer where RecordId = 1"));
            }
        }

        // DISPO-08: marking a row changed sums the user's changed rows of this company only (100), not also those of
        // the same user in company 2 (macro DispoArtikelStatBenutzerMarkGeaendert).
        [Fact]
        public void DispoArtikelStatBenutzerMarkGeaendert_TotalOfOneCompany()
        {
            using (var man = DispoDatabase.Open053())
            {
                var conn = man.MainDevice.RealConnection();
                conn.Execute("UPDATE abaDisArtikelStatistikBenutzer SET GesamtPreis = 100 WHERE RecordId = 1");
                conn.Execute("UPDATE tabaDisArtikelStatistikBenutzer SET IstGeaendert = -1 WHERE Mandant = 1");
                conn.Execute("INSERT INTO abaDisArtikelStatistikBenutzer (ConnId, Mandant, Artikelnummer, AuspraegungID, Standort, Benutzer, GesamtPreis, IstGeaendert) VALUES (1, 2, 'D-100', 0, 'ohne', 'sa', 50, -1)");
                Macro(man, "DispoArtikelStatBenutzerMarkGeaendert", out var cancel, out var msg, "_MethodName=SetGeandert", "_RecordId=1", "_Benutzer=sa");
                Assert.False(cancel, msg);
                Assert.Equal(100m, conn.QuerySingle<decimal>("select Gesamtpreis from tabaDisArtikelStatistikBenutzer where Mandant = 1 and Benutzer = 'sa'"));
            }
        }

        // DISPO-09: "emergency quantity to order" puts the row's emergency demand, rounded up to whole packs, into the
        // proposal and the quantity to order (macro DispoSetDisponierenNotMenge); the company's planning setting is read
        // back by number (macro class DispoGetMandantProperty).
        [Fact]
        public void DispoSetDisponierenNotMenge_AndMandantProperty()
        {
            using (var man = DispoDatabase.Open053())
            {
                Macro(man, "DispoSetDisponierenNotMenge", out var cancel, out var msg, "_Benutzer=sa");
                Assert.False(cancel, msg);
                var row = man.MainDevice.RealConnection().QuerySingle("select DispoBedarf, Dispovorschlag, Disponieren, DisponierenEKME from abaDisArtikelStatistikBenutzer where RecordId = 1");
                Assert.Equal(60m, Convert.ToDecimal(row.DispoBedarf));
                Assert.Equal(100m, Convert.ToDecimal(row.Disponieren));     // 60 kg up to packs of 50
                Assert.Equal(4m, Convert.ToDecimal(row.DisponierenEKME));   // sacks of 25 kg

                var result = Macro(man, "DispoGetMandantProperty", out cancel, out msg, "_Eigenschaft=250200527", "_Wert=");
                Assert.False(cancel, msg);
                Assert.Equal("EBB", result.TryGetItem("_Wert").Value);
            }
        }

        // DISPO-10: the library call copies the emergency quantity of each row of the screen's purchase list into the
        // quantity to order and its purchase units (AppLibrary DispoNotMengeBedarfToDisponieren).
        [Fact]
        public void NotMengeBedarfToDisponieren_CopiesIntoScreenRows()
        {
            using (var man = DispoDatabase.Open053())
            {
                var row = new DataContainer();
                row.Fill("Disponieren", 0m); row.Fill("NotMenge", 60m); row.Fill("UmrechnungsfaktorEK", 25m);
                var data = new DataContainer();
                data.SetChild(new DataContainerSet { row }, "DispoArtikelEK");
                var call = new belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls.DispoNotMengeBedarfToDisponieren();
                Assert.Equal(string.Empty, call.Run(man, "NotMengeBedarfToDisponieren", data));
                Assert.Equal(60m, Convert.ToDecimal(row["Disponieren"]));
                Assert.Equal(2.4m, Convert.ToDecimal(row["DisponierenEKME"]));
            }
        }

        // DISPO-11: restarting the data preparation runs the planning model (003 DisModel) under the company's semaphore
        // and stops at its own bulk-copy check; the last-run check reports when no preparation has finished, and how
        // old the last one is.
        [Fact]
        public void DispoJobRestart_StopsAtBulkCopy_LastRunChecked()
        {
            using (var man = DispoDatabase.Open053())
            {
                Macro(man, "DispoJobRestart", out var cancel, out var msg);
                Assert.True(cancel);
                Assert.Equal("Only SqlConnection Supported", msg);

                Macro(man, "DispoArtikelCheckLetzteAusfuehrungsZeit", out cancel, out msg);
                Assert.Equal("Es wurde noch keine Datenaktualisierung gestartet.", msg);

                man.MainDevice.RealConnection().Execute("insert into abaDisAusfuerungsZeiten (Mandant, Bezeichnung, StartZeit, EndeZeit) values (1, 'DisModel.Execute', @s, @e)",
                    new { s = DateTime.Now.AddDays(-2).AddHours(-3), e = DateTime.Now.AddDays(-2).AddHours(-2) });
                Macro(man, "DispoArtikelCheckLetzteAusfuehrungsZeit", out cancel, out msg);
                Assert.StartsWith("Die letzte Datenaktualisierung ist älter als 2 Tage und 2 Stunden", msg);
            }
        }

        // DISPO-02 from the planning stack (macro DispoStapel, 052 DispoStapelBestellungBuildEngine): the stack line of 8
        // sacks = 200 kg becomes a purchase order line of 200 kg; the stack is used up.
        [Fact]
        public void DispoStapelToBestellung_OrdersBaseQuantity()
        {
            var file = DispoDatabase.NewFile();
            RenlarexHost.HostSession.Seed(file, new[] { DispoDatabase.Data("dispo-stapel-seed.sql") });
            using (var man = DispoDatabase.Open(file))
            {
                var result = Macro(man, "DispoStapel", out var cancel, out var msg, "_Method=DispoStapelToBestellung", "_Dispostapel=ST-8", "_Belegkennzeichen=EBB", "_SessionId=5");
                Assert.Equal("1", result.TryGetItem("_AnzahlBelege").Value);
                var conn = man.MainDevice.RealConnection();
                Assert.Equal(200m, conn.QuerySingle<decimal>("select p.MengeBasis from KHKEKBelege b join KHKEKBelegePositionen p on p.BelID = b.BelID where b.A0Empfaenger = 'L-100' and p.Artikelnummer = 'D-100'"));
                Assert.Equal(0, conn.QuerySingle<int>("select count(*) from ELBELORDispoStapelPositionen where Stapelkennung = 'ST-8'"));
            }
        }

        // DISPO-02 from a stack of two suppliers whose second order cannot be saved (its article is no longer in the
        // article master): the failure is reported, the first supplier's order is made and its line used up, while the
        // second supplier's line stays in the stack with its 4 sacks.
        [Fact]
        public void DispoStapelToBestellung_FailedOrderKeepsItsStackLine()
        {
            var file = DispoDatabase.NewFile();
            RenlarexHost.HostSession.Seed(file, new[] { DispoDatabase.Data("dispo-stapel-seed.sql") });
            using (var man = DispoDatabase.Open(file))
            {
                var conn = man.MainDevice.RealConnection();
                conn.Execute("insert into ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, IstGesperrt, Aktiv) values ('L-200', 'K', 1, 'Muehle Sued', 0, -1)");
                conn.Execute(@"insert into ELBELORDispoStapelPositionen (Mandant, ID, Stapelkennung, Artikelnummer, AuspraegungID, Lieferant, Liefertermin, Menge,
                               MengeBasis, MengeEKUmrechnung, Einzelpreis, Preiseinheit, Rabatt) values (1, 2, 'ST-8', 'D-900', 0, 'L-200', '2027-01-20', 4, 100, 25, 10, 1, 0)");
                var ex = Record.Exception(() => Macro(man, "DispoStapel", out var cancel, out var msg, "_Method=DispoStapelToBestellung", "_Dispostapel=ST-8", "_Belegkennzeichen=EBB", "_SessionId=5"));
                Assert.Contains("D-900", ex.Message);
                Assert.Equal(200m, conn.QuerySingle<decimal>("select p.MengeBasis from KHKEKBelege b join KHKEKBelegePositionen p on p.BelID = b.BelID where b.A0Empfaenger = 'L-100' and p.Artikelnummer = 'D-100'"));
                var rest = conn.QuerySingle("select Lieferant, Menge, MengeBasis from ELBELORDispoStapelPositionen where Stapelkennung = 'ST-8'");
                Assert.Equal("L-200", (string)rest.Lieferant);
                Assert.Equal(4m, Convert.ToDecimal(rest.Menge));
                Assert.Equal(100m, Convert.ToDecimal(rest.MengeBasis));
                Assert.Equal(1, conn.QuerySingle<int>("select count(*) from ELBELORDispoStapel where Stapelkennung = 'ST-8'"));
            }
        }

        // DISPO-12: splitting a planning row: the form opens with the row's 130 kg as one position (data service
        // BelegAufteilenDataService, OpenForm); split into 80 kg on 20 Jan and 50 kg on 3 Feb with a document per date,
        // Execute makes two purchase orders (052 BestellungBuildEngine) and the row is done.
        [Fact]
        public void BelegAufteilen_SplitsIntoTwoPurchaseOrders()
        {
            using (var man = DispoDatabase.Open053())
            {
                Macro(man, "BelegAufteilen", out var cancel, out var msg, "_RecordId=1");
                Assert.False(cancel, msg);
                var ds = new belnetor.Sage100.Wawi.Disposition.RealTimeData.Dataservice.BelegAufteilenDataService();
                ds.Initialize(man);
                var data = new DataContainer();
                data.Fill("RecordId", 1); data.Fill("Benutzer", "sa");
                ds.Execute(new DataServiceExecuteRequest { MethodName = "OpenForm", Data = data });
                Assert.Equal("L-100", data["Lieferant"]);
                var pos = (DataContainerSet)data.GetChild("Positionen");
                Assert.Equal(130m, Convert.ToDecimal(Assert.Single(pos)["MengeBasis"]));

                var second = new DataContainer();
                foreach (var f in pos[0].FieldEntries) second.Fill(f.Key, f.Value);
                pos[0]["MengeBasis"] = 80m;
                second["MengeBasis"] = 50m; second["Liefertermin"] = new DateTime(2027, 2, 3);
                pos.Add(second);
                data["Belegkennzeichen"] = "EBB"; data["Belegdatum"] = new DateTime(2027, 1, 13); data["Belegjahr"] = (short)2027;
                data["Erfassungsart"] = (short)0; data["LieferterminModus"] = 0;
                ds.Execute(new DataServiceExecuteRequest { MethodName = "Execute", Data = data });
                Assert.Equal(2, Convert.ToInt32(data["AnzahlBelege"]));
                var orders = man.MainDevice.RealConnection().Query("select b.Liefertermin, p.MengeBasis from KHKEKBelege b join KHKEKBelegePositionen p on p.BelID = b.BelID where p.Artikelnummer = 'D-100' order by b.Liefertermin").ToList();
                Assert.Equal(new[] { 80m, 50m }, orders.Select(o => (decimal)Convert.ToDecimal(o.MengeBasis)).ToArray());
                Assert.Equal(0m, man.MainDevice.RealConnection().QuerySingle<decimal>("select Disponieren from abaDisArtikelStatistikBenutzer where RecordId = 1"));
            }
        }

        // DISPO-13: the company's planning settings: the macro GrundlagenMandanteneinstellungen splits the bit value of
        // the plan basis into its flags; the settings screen's data service reads the settings and saves a change, and
        // refuses a save whose version stamp is not the stored one (Concurrency) without writing it.
        [Fact]
        public void Mandanteneinstellungen_BitsReadAndSaved()
        {
            using (var man = DispoDatabase.Open053())
            {
                var result = Macro(man, "GrundlagenMandanteneinstellungen", out var cancel, out var msg, "_Methode=GetPlanermittlungAufBasisBits",
                    "_PlanermittlungAufBasisBitsValue=11", "_PlanermittlungAufBasisBitAbsatzplanung=0", "_PlanermittlungAufBasisBitOffeneRV=0",
                    "_PlanermittlungAufBasisBitOffeneAuftraege=0", "_PlanermittlungAufBasisBitOffeneAuftraegeAktion=0", "_PlanermittlungAufBasisBitFertigungsbedarf=0");
                Assert.False(cancel, msg);
                Assert.Equal(new[] { "1", "2", "0", "8", "0" }, new[] { "Absatzplanung", "OffeneRV", "OffeneAuftraege", "OffeneAuftraegeAktion", "Fertigungsbedarf" }
                    .Select(n => result.TryGetItem("_PlanermittlungAufBasisBit" + n).Value).ToArray());

                var ds = new belnetor.Sage100.Wawi.Disposition.RealTimeData.Dataservice.MandantenPropertyDataService();
                ds.Initialize(man);
                var data = ds.GetItem(new DataActionRequest { Key = "1" }).Data;
                Assert.Equal("EBB", data["EKBelegKennzeichen"]);
                data["EKBelegKennzeichen"] = "EBX";
                Assert.Equal(DataActionResultStatus.Concurrency, ds.Update(new DataActionRequest<DataContainer> { Data = data, VersionStamp = "stale" }).Status);
                var conn = man.MainDevice.RealConnection();
                Assert.Equal("EBB", conn.QuerySingle<string>("select Wert from ELBELORMandanten where Eigenschaft = 250200527"));
                Assert.Equal(DataActionResultStatus.Ok, ds.Update(new DataActionRequest<DataContainer> { Data = data, VersionStamp = data.VersionStamp }).Status);
                Assert.Equal("EBX", conn.QuerySingle<string>("select Wert from ELBELORMandanten where Eigenschaft = 250200527"));
            }
        }

        // DISPO-14: cockpit views: the detail parts of the cockpit package as rows (business process
        // DisBenutzerEinstellungenUIDetailParts on the screen metadata), and the stock documents view enriched with the
        // purchase document's kind and location, "ohne" for none (DisDispoBestandBelege); the history view opens with the stock.
        [Fact]
        public void CockpitViews_DetailPartsAndStockDocuments()
        {
            using (var man = DispoDatabase.Open053())
            {
                var parts = new belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisBenutzerEinstellungenUIDetailParts()
                    .Run(man, new NamedParameters(), new RowSet(), null, new System.Collections.Generic.Dictionary<string, string> { ["MasterElementName"] = "DispoCockpit" });
                Assert.Null(parts.ErrorMessage);
                Assert.Equal(new[] { "frmArtikelInfo", "lstBestandBelege" }, parts.Select(r => (string)r["KeyValue"]).ToArray());
                Assert.All(parts, r => Assert.Equal("DispoCockpit", r["MasterElement"]));

                man.MainDevice.RealConnection().Execute("insert into ELBELOREKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, A0Empfaenger) values (1, 901, 'EBB', 901, '2027-01-10', 'L-100')");
                var rows = new RowSet { Columns = { "BelID", "Belegart", "Standort" } };
                var row = new Row(); row.Fill("BelID", 901); rows.Add(row);
                var drill = new DrilldownInformation();
                drill.Keys.ParentKey1 = new DrilldownKey { Value = "sa" }; drill.Keys.ParentKey2 = new DrilldownKey { Value = "1" }; drill.Keys.ParentKey4 = new DrilldownKey { Value = "ohne" };
                var prms = new NamedParameters { new NamedParameter("Erfassungsart", "4100") };
                var docs = new belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisDispoBestandBelege().Run(man, prms, rows, drill, null);
                Assert.Null(docs.ErrorMessage);
                Assert.Equal("ohne", Assert.Single(docs)["Standort"]);
                Assert.Equal("EBB", docs[0]["Belegkennzeichen"]);

                // the history view starts with the article's stock of the planning statistics (003 DispoverlaufData, DisDispoverlauf)
                man.MainDevice.RealConnection().Execute("update abaDisArtikelStatistik set Bestand = 175 where Artikelnummer = 'D-100'");
                drill.Keys.ParentKey1 = new DrilldownKey { Value = "D-100" }; drill.Keys.ParentKey2 = new DrilldownKey { Value = "0" };
                var verlauf = new belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisDispoverlauf()
                    .Run(man, new NamedParameters { new NamedParameter("MitPps", "0") }, new RowSet(), drill, null);
                Assert.Null(verlauf.ErrorMessage);
                Assert.Equal(998, Convert.ToInt32(verlauf[0]["DispoType"]));
                Assert.Equal(175m, Convert.ToDecimal(verlauf[0]["Bestand"]));
            }
        }

        // DISPO-14: the history view with production (MitPps) lists the production order that takes 60 kg of the flour
        // on 18 Jan (003 DispoverlaufData.GetProduktion, DisDispoverlauf).
        [Fact]
        public void DispoverlaufMitPps_ListsProductionOrder()
        {
            using (var man = DispoDatabase.Open053())
            {
                var conn = man.MainDevice.RealConnection();
                conn.Execute("insert into ELBELORPpsFaBelege (Mandant, BelID, Belegjahr, Belegnummer, Artikelnummer, USER_Standort) values (1, 7001, 2027, 7001, 'D-200', 'ohne')");
                conn.Execute("insert into ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, Type, Liefertermin, Menge) values (1, 'D-100', 0, 7001, 70, '2027-01-18', -60)");
                var drill = new DrilldownInformation();
                drill.Keys.ParentKey1 = new DrilldownKey { Value = "D-100" }; drill.Keys.ParentKey2 = new DrilldownKey { Value = "0" }; drill.Keys.ParentKey4 = new DrilldownKey { Value = "ohne" };
                var verlauf = new belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisDispoverlauf()
                    .Run(man, new NamedParameters { new NamedParameter("MitPps", "-1") }, new RowSet(), drill, null);
                Assert.Null(verlauf.ErrorMessage);
                var fa = Assert.Single(verlauf, r => Convert.ToInt32(r["Erfassungsart"]) == 7);
                Assert.Equal(7001, Convert.ToInt32(fa["Fertigungsauftrag"]));
                Assert.Equal("D-200", fa["Fertigungsartikel"]);
                Assert.Equal(-60m, Convert.ToDecimal(fa["Produktion"]));
            }
        }

        // DISPO-15: the cockpit's detail panels are shown as the user set them: listed panels per their setting, the
        // others hidden (part modification DispositionPartModification).
        [Fact]
        public void DispositionPartModification_PanelsPerUserSetting()
        {
            using (var man = DispoDatabase.Open053())
            {
                var refs = new Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess.DetailPartReferences
                {
                    new Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess.DetailPartReference { KeyValue = "frmArtikelInfo" },
                    new Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess.DetailPartReference { KeyValue = "lstBestandBelege" },
                };
                new belnetor.Sage100.Wawi.Disposition.RealTimeData.PartModificatoin.DispositionPartModification().Run(man, "DispoCockpit", refs);
                Assert.True(refs[0].IsVisible);
                Assert.False(refs[1].IsVisible);
            }
        }

        // Rules the macros rest on: a framework contract needs the article's framework procurement cycle (the whole run
        // stops, nothing written); a split of a planning row that no longer exists is cancelled; the growth recalculation
        // refuses a call without its growth factor.
        [Fact]
        public void Macros_RefuseIncompleteRequests()
        {
            using (var man = DispoDatabase.Open053())
            {
                var conn = man.MainDevice.RealConnection();
                conn.Execute("update abaDisArtikelStatistikBenutzer set DisponierenRahmen = 2000, RahmenvertragBeginn = '2027-01-01', RahmenvertragEnde = '2027-12-31', RahmenvertragErsterPlantermin = '2027-02-01' where RecordId = 1");
                Macro(man, "RahmvertragEinkaufErstellen", out var cancel, out var msg);
                Assert.True(cancel);
                Assert.Contains("Beschaffungszyklus-Rahmen = 0", msg);
                Assert.Equal(0, conn.QuerySingle<int>("select count(*) from ELBELORRahmenvertrag"));

                Macro(man, "BelegAufteilen", out cancel, out msg, "_RecordId=999");
                Assert.True(cancel);
                Assert.StartsWith("Es konnte kein Dispositionseintrag gefunden werden.", msg);

                Assert.Throws<ArgumentNullException>(() => Macro(man, "AbsatzplanCalculate", out cancel, out msg, "pPlanID=71", "pPlannummer=P-BROT", "pDatumBeginn=2027-01-01"));
                Assert.Equal(50m, conn.QuerySingle<decimal>("select MengeBasis0 from ELBELORArtikelplanungPositionen where PlanPosID = 7103"));
            }
        }
    }
}
