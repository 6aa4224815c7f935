using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Auswertungen;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.LiefBewertung;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Xunit;

namespace RenrozoChargen.Tests
{
    /// <summary>The jobs of the Wawi RENROZO batch macros and data services (087), run as the host runner's `macro` does.</summary>
    public class Chargen087JobTests
    {
        private static NamedParameters Run(MacroProcessBase macro, out bool cancel, out string message, params string[] nameValue)
        {
            var prms = new NamedParameters();
            for (int i = 0; i < nameValue.Length; i += 2) prms.Add(new NamedParameter(nameValue[i], nameValue[i + 1]));
            using (var man = RenrozoDatabase.Open())
                return macro.Run(man, prms, out cancel, out message);
        }

        // RNZ-19: the batch screen asks whether a batch exists (K-100/C1 is seeded, C9 is not).
        [Fact]
        public void GetChargeVorhanden_KnownAndUnknownBatch()
        {
            var res = Run(new GetChargeVorhanden(), out var cancel, out _, "Artikelnummer", "K-100", "Charge", "C1", "AuspraegungID", "0");
            Assert.False(cancel);
            Assert.Equal("True", res.TryGetItem("_ChargeExists").Value);
            res = Run(new GetChargeVorhanden(), out cancel, out _, "Artikelnummer", "K-100", "Charge", "C9", "AuspraegungID", "0");
            Assert.Equal("False", res.TryGetItem("_ChargeExists").Value);
        }

        // RNZ-21: goods usage of K-100/C1 prepared: new job ids are drawn; an id of an earlier run is kept and wins over the parent's.
        [Fact]
        public void PrepareWareneinsatz_JobIds()
        {
            var res = Run(new PrepareWareneinsatz(), out var cancel, out var msg, "$Parent.Artikel", "K-100", "$Parent.Charge", "C1", "$Parent.AuspraegungID", "0");
            Assert.False(cancel, msg);
            Assert.True(int.Parse(res.TryGetItem("_JobIdIn").Value) > 0);
            Assert.True(int.Parse(res.TryGetItem("_JobIdOut").Value) > 0);
            res = Run(new PrepareWareneinsatz(), out cancel, out msg, "$Parent.Artikel", "K-100", "$Parent.Charge", "C1", "$Parent.AuspraegungID", "0",
                "_JobIdIn", "7", "_JobIdOut", "8", "$Parent.JobIdIn", "12");
            Assert.False(cancel, msg);
            Assert.Equal("7", res.TryGetItem("_JobIdIn").Value);
            Assert.Equal("8", res.TryGetItem("_JobIdOut").Value);
        }
    
        // The company plus data\rnzc-087-seed.sql (recipient work table, document types and delivery note 7101).
        private static Mandant Open087()
        {
            var file = RenrozoDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "rnzc-087-seed.sql") });
            return RenrozoDatabase.Open(file);
        }

        private static NamedParameters Run(Mandant man, MacroProcessBase macro, out bool cancel, out string message, params string[] nameValue)
        {
            var prms = new NamedParameters();
            for (int i = 0; i < nameValue.Length; i += 2) prms.Add(new NamedParameter(nameValue[i], nameValue[i + 1]));
            return macro.Run(man, prms, out cancel, out message);
        }

        // A serial-number goods usage row of the batch screen comes back from the client with its production order,
        // workstation and status.
        [Fact]
        public void SerienNrWareneinsatz_ContainerBackToItem()
        {
            var dc = ChargeSerienNrWareneinsatzInOutDataContainer.ToDataContainer(new ChargeSerienNrWareneinsatzItem
                { Id = 4, FaBelId = 5001, Arbeitsplatznummer = "AP07", StatusBearbeiter = "sa", StatusDatum = new DateTime(2026, 12, 17) });
            using (var man = RenrozoDatabase.Open())
            {
                var bo = dc.FromDataContainer(man);
                Assert.Equal(((int?)5001, "AP07", "sa", (DateTime?)new DateTime(2026, 12, 17)), (bo.FaBelId, bo.Arbeitsplatznummer, bo.StatusBearbeiter, bo.StatusDatum));
            }
        }

        // RNZ-22: the recipients of raw milk batch M-10/M1 (production 5001 made K-100 C1 and C2 from it) are written for the
        // connection that the macro hands back for the report; the analyses report gets a connection id too.
        [Fact]
        public void PrepareChargenEmpfaenger_RecipientsOfRawMilk()
        {
            using (var man = Open087())
            {
                var res = Run(man, new PrepareChargenEmpfaenger(), out var cancel, out var msg, "Artikelnummer", "M-10", "ChargeVon", "M1", "ChargeBis", "M1",
                    "AuspraegungID", "0", "MitWareneinsatz", "True", "MitPpsRueckmeldungen", "True");
                Assert.False(cancel, msg);
                var charges = man.MainDevice.RealConnection().Query<string>("SELECT Artikelnummer || '/' || Charge FROM tdalnoViaNachweis WHERE ConId = @ConId ORDER BY 1",
                    new { ConId = int.Parse(res.TryGetItem("_ConnID").Value) }, man.MainDevice.RealTransaction()).ToList();
                Assert.Equal(new[] { "K-100/C1", "K-100/C2", "M-10/M1" }, charges);
                res = Run(man, new PrepareChargenAnalysen(), out cancel, out msg);
                Assert.False(cancel, msg);
                Assert.True(int.Parse(res.TryGetItem("_ConnID").Value) > 0);
            }
        }

        // A range of batches is refused; a new trace of the same connection replaces the rows of the earlier one.
        [Fact]
        public void PrepareChargenEmpfaenger_RangeRefusedAndRerunReplaces()
        {
            using (var man = Open087())
            {
                Run(man, new PrepareChargenEmpfaenger(), out var cancel, out var msg, "Artikelnummer", "M-10", "ChargeVon", "M1", "ChargeBis", "M2");
                Assert.True(cancel);
                Assert.Contains("ChargeBis", msg);
                Run(man, new PrepareChargenEmpfaenger(), out cancel, out msg, "Artikelnummer", "M-10", "ChargeVon", "M1", "ChargeBis", "M1", "MitPpsRueckmeldungen", "True");
                Run(man, new PrepareChargenEmpfaenger(), out cancel, out msg, "Artikelnummer", "K-100", "ChargeVon", "C2", "ChargeBis", "C2", "MitPpsRueckmeldungen", "True");
                Assert.False(cancel, msg);
                Assert.Equal(0, man.Scalar<int>("SELECT COUNT(*) FROM tdalnoViaNachweis WHERE Artikelnummer = 'M-10'"));
                Assert.Equal(1, man.Scalar<int>("SELECT COUNT(*) FROM tdalnoViaNachweis WHERE Artikelnummer = 'K-100' AND Charge = 'C2'"));
            }
        }

        // RNZ-23: delivery notes ask for the QS protocol, offers do not; the protocol of delivery note 7101 has one line per
        // inspected characteristic of K-100 batch C1.
        [Fact]
        public void PruefProtokollQS_FlagAndProtocolRows()
        {
            using (var man = Open087())
            {
                var res = Run(man, new PruefProtokollQS(), out var cancel, out var msg, "_Belegkennzeichen", "VVL", "_Erfassungsart", "4000", "_BelegartMitPruefProtokoll", "");
                Assert.False(cancel, msg);
                Assert.Equal("TRUE", res.TryGetItem("_BelegartMitPruefProtokoll").Value);
                res = Run(man, new PruefProtokollQS(), out cancel, out msg, "_Belegkennzeichen", "VVA", "_Erfassungsart", "4000", "_BelegartMitPruefProtokoll", "");
                Assert.Equal("FALSE", res.TryGetItem("_BelegartMitPruefProtokoll").Value);

                var prms = new NamedParameters { new NamedParameter("rpErfassungsart", "4000"), new NamedParameter("rpBelID", "7101") };
                var rows = new belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.BusinessProcesses.PruefProtokollQS().Run(man, prms, new RowSet());
                Assert.Null(rows.ErrorMessage);
                Assert.Equal(new[] { "C1:1", "C1:2" }, rows.Select(r => r["Charge"] + ":" + r["MerkmalID"]).OrderBy(x => x).ToArray());
            }
        }

        // RNZ-15: the suppliers' grades from their milk analyses (data\rnzc-liefbewertung-seed.sql): best batch (MAX) of L-710 is
        // A, of L-720 B, one tracking row each; with L-720's receipt 8201 ignored its best batch is LB3 (C); the reset clears them.
        [Fact]
        public void LieferBewertung_GradesIgnoreAndReset()
        {
            var file = RenrozoDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "rnzc-liefbewertung-seed.sql") });
            using (var man = RenrozoDatabase.Open(file))
            {
                string Grades() => string.Join(",", man.MainDevice.RealConnection().Query<string>("SELECT Kto || ':' || IFNULL(USER_CharAnaLiefBewertung, '-') FROM ELBELORKontokorrent WHERE Kto LIKE 'L-7%' ORDER BY Kto", null, man.MainDevice.RealTransaction()));
                Run(man, new LieferBewertungExecute(), out var cancel, out var msg, "LieferantVon", "L-700", "LieferantBis", "L-799", "PeriodeVon", "2026012", "PeriodeBis", "2026012", "Bewertung", "MAX");
                Assert.False(cancel, msg);
                Assert.Equal("L-710:A,L-720:B", Grades());
                Assert.Equal(2, man.Scalar<int>("SELECT COUNT(*) FROM dalnoViaLieferantbewertungTracking"));
                Run(man, new LieferBewertungEkBelegIgnoreExecute(), out cancel, out msg, "_BelID", "8201", "_IgnoreValue", "-1");
                Run(man, new LieferBewertungExecute(), out cancel, out msg, "LieferantVon", "L-700", "LieferantBis", "L-799", "Bewertung", "MAX");
                Assert.False(cancel, msg);
                Assert.Equal("L-710:A,L-720:C", Grades());
                Assert.Equal("C", man.Scalar<string>("SELECT Bewertung FROM dalnoViaLieferantbewertungTracking WHERE Kto = 'L-720'"));
                Run(man, new LieferBewertungReset(), out cancel, out msg, "LieferantVon", "L-700", "LieferantBis", "L-799", "DatumAbLieferantenbewertung", "2026-12-05");
                Assert.Equal("L-710:-,L-720:-", Grades());
            }
        }

        // RNZ-19: an error the customization hook reports while batch K-100/C1 fills the screen's container, or the
        // container the batch, stops the filling.
        [Fact]
        public void ChargeMainDataContainer_HookFehlerBrichtAb()
        {
            using (var man = RenrozoDatabase.Open())
            {
                var c = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.ChargeHelper.GetChargeMainContainer(man, "K-100", 0, "C1", false);
                var dto = ChargeMainDataContainer.ToDataContainer(man, c);
                Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Register(new HookFehler());
                try
                {
                    Assert.Throws<ApplicationException>(() => ChargeMainDataContainer.ToDataContainer(man, c));
                    Assert.Throws<ApplicationException>(() => dto.FromDataContainer(man));
                }
                finally { Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear(); }
            }
        }

        private class HookFehler : Renlarex.OfficeLine.Shared.Customizing.IGarritixCallback
        {
            public bool Entry(Renlarex.OfficeLine.Shared.Customizing.IGarritixContext context)
            {
                (context as belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.GARRITIX.GarritixContextChargeMainContainerProxy)?.Errors.AppendError(1, "Hook");
                return true;
            }
        }
}
}
