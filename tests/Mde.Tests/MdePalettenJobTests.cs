using System;
using System.IO;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using RenlarexHost;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Xunit;

namespace Mde.Tests
{
    /// <summary>The pallet variants of the MDE postings (078, MDE-25…27) and the MDE stock macros (079, MDE-28/29) on
    /// data/mde-seed.sql and data/mde-pal-seed.sql: builders as 076's VerarbeitungMdeBelegeJob drives them (Initialize,
    /// Prepare, Execute), macros through the host runner.</summary>
    public class MdePalettenJobTests
    {
        private const long Wareneingang = 2612180001;

        private static string NewFile()
        {
            var file = MdeDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "mde-pal-seed.sql") });
            return file;
        }

        private static T Build<T>(Mandant man, long mdeBelId) where T : MdeBuildBase, new()
        {
            var beleg = MdeBelegeData.Get(man.MainDevice.RealConnection, null, 1, 7, "MDE01", mdeBelId, TableMode.Standard);
            var builder = new T();
            builder.Initialize(man, 2026, beleg, new ApplicationStateInfo(), true);
            builder.Prepare();
            builder.Execute();
            return builder;
        }

        /// <summary>The host runner on the file with 079's macros (--db file --plugin 079 macro args); its output with "rc=n".</summary>
        private static string Macro(string file, params string[] args)
        {
            var old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            try
            {
                var plugin = typeof(belnetor.Sage100.Wawi.Mde.RENROZO.RealTimeData.Makros.MdeBelegFehlbestandBuchen).Assembly.Location;
                sw.WriteLine("rc=" + Program.Main(new[] { "--db", file, "--plugin", plugin, "macro" }.Concat(args).ToArray()));
            }
            finally { Console.SetOut(old); }
            return sw.ToString();
        }

        // MDE-25: the goods receipt posted by the pallet variant of the purchase builder stops at the licence of "mobile
        // Datenerfassung" (the licence library refuses): no ERP document, the MDE document keeps the error and stays open.
        [Fact]
        public void MdeBuildAbfPaletten_StopsAtLicence()
        {
            using (var man = MdeDatabase.Open(NewFile()))
            {
                var builder = Build<MdeBuildAbfPaletten>(man, Wareneingang);
                Assert.Contains("keine Lizenz", builder.Errors.GetDescriptionSummary());
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM KHKEKBelege")));
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = " + Wareneingang)));
                Assert.Contains("mobile Datenerfassung", (string)MdeDatabase.Scalar(man, "SELECT MdeFehler FROM abaMdeBelege WHERE MdeBelID = " + Wareneingang));
            }
        }

        // MDE-26: the pallet release of a captured document stops at the same licence; no pallet is released.
        [Fact]
        public void PalFreigabe_StopsAtLicence()
        {
            using (var man = MdeDatabase.Open(NewFile()))
            {
                var builder = Build<PalFreigabe>(man, Wareneingang);
                Assert.Contains("mobile Datenerfassung", builder.Errors.GetDescriptionSummary());
                Assert.Null(builder.PalettenManager);
            }
        }

        // MDE-27: the pallet pre-builders run in Prepare after the licence check: on the refused stock correction (type
        // WEK) none of them ran (the first, PalettenManagerInitializer, would have set the pallet manager).
        [Fact]
        public void PalettenPrebuilders_NotRunAfterRefusal()
        {
            using (var man = MdeDatabase.Open(NewFile()))
            {
                var builder = Build<MdeBuildLagerKorrekturPaletten>(man, 2612180101);
                Assert.Contains("keine Lizenz", builder.Errors.GetDescriptionSummary());
                Assert.Contains(builder.PreBuilders, p => p is belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders.PalettenManagerInitializer);
                Assert.Null(builder.PalettenManager);
            }
        }

        // MDE-27: the pallet composite of a master target position whose load carriers hold none of the pallet carrier type
        // (Typ 0): the new target pallet is made and no missing carrier is read.
        [Fact]
        public void VerbundCreator_TargetWithoutPalletCarrier_MakesTargetPallet()
        {
            using (var man = MdeDatabase.Open(NewFile()))
            {
                var beleg = MdeBelegeData.Get(man.MainDevice.RealConnection, null, 1, 7, "MDE01", 2612180101, TableMode.Standard);
                var builder = new MdeBuildLagerKorrekturPaletten();
                builder.Initialize(man, 2026, beleg, new ApplicationStateInfo(), true);
                builder.MdeBelegart.PalInPalWirkung = PalInPalWirkung.Erzeugen;
                new PalettenManagerInitializer().Process(builder);
                var ziel = builder.VorbereiteterBeleg.AddPosition();
                ziel.PosType = MdePositionsType.MasterPalZielLBPos;
                ziel.Ladungstraegers.Add(new MdeBelegPositionLadungstraeger { Ladungstraeger = "KARTON", Typ = 1, Anzahl = 1 });

                Assert.Null(Record.Exception(() => new VerbundCreator().Process(builder)));
                Assert.NotNull(ziel.Referenzen[0].Paletten[0].Palette());
            }
        }

        private const string Typ074 = "belnetor.Sage100.Wawi.Mde, belnetor.Sage100.Wawi.Mde.Builders.";

        /// <summary>The engine 076's factory makes for a document type's "type" (as the processing task VerarbeitungMdeBelege
        /// does), on data/mde-pal-task-seed.sql.</summary>
        private static IMdeBuildEngine Engine(Mandant man, string type, long mdeBelId) =>
            belnetor.Sage100.Wawi.Mde.Jobs.BuildEngineFactory.GetBuildEngine(type, man, 2026,
                MdeBelegeData.Get(man.MainDevice.RealConnection, null, 1, 7, "MDE01", mdeBelId, TableMode.Standard), true);

        private static string NewTaskFile()
        {
            var file = NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "mde-pal-task-seed.sql") });
            return file;
        }

        // MDE-25/26 as the processing task reaches them: with the pallet assemblies there, 076's factory takes 078's
        // pallet variant of the 074 builder a document type names; 078's own builders are taken as named.
        [Fact]
        public void BuildEngineFactory_TakesPalettenVariants()
        {
            using (var man = MdeDatabase.Open(NewTaskFile()))
            {
                Assert.IsType<MdeBuildAbfPaletten>(Engine(man, Typ074 + "MdeBuildAbf", Wareneingang));
                Assert.IsType<MdeBuildLagerKorrekturPaletten>(Engine(man, Typ074 + "MdeBuildLagerKorrektur", 2612180101));
                Assert.IsType<PalFreigabe>(Engine(man, "belnetor.Sage100.Wawi.Mde.RENROZO, belnetor.Sage100.Wawi.Mde.RENROZO.Builders.PalFreigabe", 2612180106));
            }
        }

        // MDE-25 (the path without the licence): a document type marked istVerarbeitenNOP is only set processed by the
        // pallet variant, without the licence check, the pre-builders or an ERP booking.
        [Fact]
        public void NopDocumentType_SetProcessedWithoutLicence()
        {
            using (var man = MdeDatabase.Open(NewTaskFile()))
            {
                var engine = Engine(man, Typ074 + "MdeBuildDummy", 2612180107);
                Assert.IsType<MdeBuildDummyPaletten>(engine);
                engine.Prepare();
                engine.Execute();
                Assert.NotEqual(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = 2612180107")));
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbuchungen")));
            }
        }

        // MDE-28: place 11 holds none of the received articles, so the check finds a shortage; booking the shortage makes
        // one stock job with a receipt (ZM) per article and place, after which the same check passes.
        [Fact]
        public void Fehlbestand_ValidateBookValidate()
        {
            var file = NewFile();
            var check = Macro(file, "MdeBelegFehlbestandValidate", "$Me($IndexSelected).RecordKey=[7:MDE01:2612180001]");
            Assert.Contains("_ValidLagerbestand = 0", check);

            var book = Macro(file, "MdeBelegFehlbestandBuchen", "RecordKey=[1:A-100:0:11::|1:A-200:0:11::]");
            Assert.Contains("macro MdeBelegFehlbestandBuchen done", book);
            Assert.Contains("_LagerJobID = 1", book);
            using (var man = MdeDatabase.Open(file))
            {
                Assert.Equal(2L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbuchungen WHERE Job = 1 AND Bewegungsart = 'ZM' AND ZielLPKennung = 11")));
                Assert.Equal(5m, Convert.ToDecimal(MdeDatabase.Scalar(man, "SELECT Bestand FROM ELBELORLagerplatzbestaende WHERE PlatzID = 11 AND Artikelnummer = 'A-100'")));
            }

            Assert.DoesNotContain("_ValidLagerbestand", Macro(file, "MdeBelegFehlbestandValidate", "$Me($IndexSelected).RecordKey=[7:MDE01:2612180001]"));
        }

        // MDE-28 (rule): rows already booked are skipped, so booking the same shortage again makes no second stock job.
        [Fact]
        public void FehlbestandBuchen_BookedRowsNotBookedAgain()
        {
            var file = NewFile();
            Macro(file, "MdeBelegFehlbestandValidate", "$Me($IndexSelected).RecordKey=[7:MDE01:2612180001]");
            Macro(file, "MdeBelegFehlbestandBuchen", "RecordKey=[1:A-100:0:11::]");
            var again = Macro(file, "MdeBelegFehlbestandBuchen", "RecordKey=[1:A-100:0:11::]");
            Assert.Contains("_LagerJobID = 0", again);
            using (var man = MdeDatabase.Open(file))
                Assert.Equal(1L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM ELBELORLagerplatzbuchungenJobs")));
        }

        // MDE-28 (serial number): with A-200 serial-managed, the missing serial SN-0001 is booked with its one unit.
        [Fact]
        public void FehlbestandBuchen_BooksOneUnitForAMissingSerialNumber()
        {
            var file = NewFile();
            using (var man = MdeDatabase.Open(file))
                MdeDatabase.Scalar(man, "UPDATE abaMdeBelegePositionen SET Nachweispflicht = 3 WHERE MdeBelID = " + Wareneingang + " AND MdeBelPosID = 2");
            var connId = System.Text.RegularExpressions.Regex.Match(Macro(file, "MdeBelegFehlbestandValidate", "$Me($IndexSelected).RecordKey=[7:MDE01:2612180001]"), @"_ConnId = (\d+)").Groups[1].Value;
            Assert.Contains("_LagerJobID = 1", Macro(file, "MdeBelegFehlbestandBuchen", "RecordKey=[" + connId + ":A-200:0:11::SN-0001]"));
            using (var man = MdeDatabase.Open(file))
                Assert.Equal(1m, Convert.ToDecimal(MdeDatabase.Scalar(man, "SELECT MengeBasis FROM ELBELORLagerplatzbuchungen WHERE Job = 1 AND Artikelnummer = 'A-200'")));
        }

        // MDE-28 (error path): a check without the selected document's key cancels with the parameter's name.
        [Fact]
        public void FehlbestandValidate_WithoutKey_Cancels()
        {
            Assert.Contains("cancelled: ", Macro(NewFile(), "MdeBelegFehlbestandValidate", "Other=1"));
        }

        // MDE-29: changing the actual stock of count position 1 is refused while a shipping unit was counted on it;
        // position 2 (no unit) and a call without position are allowed.
        [Fact]
        public void InventurIstbestandValidate_RefusedWhileShippingUnitCounted()
        {
            var file = NewFile();
            Assert.Contains("cancelled: Achtung! Es existieren Versandeinheiten", Macro(file, "MdeInventurIstbestandValidate", "_ZaehllisteID=3", "_Position=1"));
            Assert.Contains("macro MdeInventurIstbestandValidate done", Macro(file, "MdeInventurIstbestandValidate", "_ZaehllisteID=3", "_Position=2"));
            Assert.Contains("macro MdeInventurIstbestandValidate done", Macro(file, "MdeInventurIstbestandValidate", "_ZaehllisteID=3"));
        }
    }
}
