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
            try { return ((MacroProcessBase)Activator.CreateInstance(type, true)).Run(man, prms, out cancel, out message); }
            catch (Exception e) { throw new Exception(e.ToString()); }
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
    }
}
