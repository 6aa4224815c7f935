using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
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
    }
}
