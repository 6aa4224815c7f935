using System;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Disposition.Tests
{
    /// <summary>053's macros on the framework contracts still open (abaDisRahmenvertragHerkunft) and on the location
    /// mapping (abaDisStandortMapping), started as the host runner starts them.</summary>
    public class DispoRahmenStandortTests
    {
        private static NamedParameters Macro(Mandant man, string cls, out bool cancel, out string message, params string[] pairs)
        {
            var type = typeof(belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess.DisArtikelGraph).Assembly.GetTypes()
                .Single(t => t.Name == cls && typeof(MacroProcessBase).IsAssignableFrom(t));
            var prms = new NamedParameters();
            prms.AddRange(pairs.Select(p => new NamedParameter(p.Substring(0, p.IndexOf('=')), p.Substring(p.IndexOf('=') + 1))));
            return ((MacroProcessBase)Activator.CreateInstance(type, true)).Run(man, prms, out cancel, out message);
        }

        private static Mandant Open(string seed)
        {
            var file = DispoDatabase.NewFile053();
            RenlarexHost.HostSession.Seed(file, new[] { DispoDatabase.Data(seed) });
            return DispoDatabase.Open(file);
        }

        // DISPO-08: the framework quantity to order is the open demand due by the end date (100 - 20 - 10 kg) less what
        // the active purchase contract still holds (2 sacks of 25 kg, 20 kg called off): 40 kg; the ended purchase
        // contract, the sales contract and the demand due later do not count.
        [Fact]
        public void DispoArtikelStatBenutzerCalculateRav_SubtractsOpenPurchaseContracts()
        {
            using (var man = Open("dispo-053-rav.sql"))
            {
                var result = Macro(man, "DispoArtikelStatBenutzerCalculateRav", out var cancel, out var msg,
                    "_RecordId=1", "_Benutzer=sa", "_RavEndeDatum=2027-01-31", "_RavMengeNeu=0");
                Assert.False(cancel, msg);
                Assert.Equal("40", result.TryGetItem("_RavMengeNeu").Value);
            }
        }

        // DISPO-13: switching location planning off keeps each configured location and plans everything at 'ohne';
        // switching it on again restores them and drops the rows that never had one. Other companies stay as they are.
        [Fact]
        public void SetStandortBeruecksichtigen_KeepsAndRestoresTheLocations()
        {
            using (var man = Open("dispo-053-standort.sql"))
            {
                const string rows = "select Mandant, DisStandort, DisStandortKonfiguriert from abaDisStandortMapping order by Mandant, DisStandortKonfiguriert, DisStandort";
                Macro(man, "GrundlagenMandanteneinstellungen", out var cancel, out var msg, "_Methode=SetStandortBeruecksichtigen", "_StandortBeruecksichtigen=false");
                Assert.False(cancel, msg);
                Assert.Equal(new[] { "1:ohne:", "1:ohne:NORD", "1:ohne:SUED", "2:WEST:" },
                    man.MainDevice.RealConnection().Query(rows).Select(r => r.Mandant + ":" + r.DisStandort + ":" + r.DisStandortKonfiguriert).ToArray());

                Macro(man, "GrundlagenMandanteneinstellungen", out cancel, out msg, "_Methode=SetStandortBeruecksichtigen", "_StandortBeruecksichtigen=true");
                Assert.False(cancel, msg);
                Assert.Equal(new[] { "1:NORD:NORD", "1:SUED:SUED", "2:WEST:" },
                    man.MainDevice.RealConnection().Query(rows).Select(r => r.Mandant + ":" + r.DisStandort + ":" + r.DisStandortKonfiguriert).ToArray());
            }
        }

        // DISPO-13: a location changed while location planning is on is the one kept at the next switch-off and restored
        // at the next switch-on (macro and settings screen alike).
        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void SetStandortBeruecksichtigen_KeepsALocationChangedWhileOn(bool viaSettingsScreen)
        {
            using (var man = Open("dispo-053-standort.sql"))
            {
                Action<bool> set = on =>
                {
                    if (!viaSettingsScreen) { Macro(man, "GrundlagenMandanteneinstellungen", out _, out _, "_Methode=SetStandortBeruecksichtigen", "_StandortBeruecksichtigen=" + (on ? "true" : "false")); return; }
                    var manager = new belnetor.Sage100.Wawi.Disposition.RealTimeData.MandantenPropertyManager(man);
                    var settings = manager.GetItem();
                    settings.StandortBeruecksichtigen = on ? -1 : 0;
                    manager.SetDisStandortMappingKonfiguriert(settings);
                };
                set(false);
                set(true);
                man.MainDevice.RealConnection().Execute("update abaDisStandortMapping set DisStandort = 'OST' where DisStandort = 'NORD'");
                set(false);
                set(true);
                Assert.Equal(new[] { "OST", "SUED" },
                    man.MainDevice.RealConnection().Query<string>("select DisStandort from abaDisStandortMapping where Mandant = 1 order by DisStandort").ToArray());
            }
        }
    }
}
