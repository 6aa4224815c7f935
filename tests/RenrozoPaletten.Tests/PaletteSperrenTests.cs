/*
 * Tests pallet locking against a seeded copy of the database. The theory runs the lock macro with
 * string named parameters and reads the pallet's status and reason back through Dapper. The fact
 * drives FreigabeManager twice on one pallet and reads the status after each call. All reads go
 * through the session's own connection and transaction, the same MainDevice the code under test is
 * given.
 */
using System;
using System.IO;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge;
using Dapper;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using Xunit;

namespace RenrozoPaletten.Tests
{
    /// <summary>RNZ-20: 087's macro ChargeVersandeinheitSperren locks one pallet (data/pal-sperren-seed.sql).</summary>
    public class PaletteSperrenTests
    {
        // Released pallets (3) end locked (1), also the one whose batch C7 has a special release (4).
        [Theory]
        [InlineData(340123450000001014)]
        [InlineData(340123450000001038)]
        public void ChargeVersandeinheitSperren_PaletteGesperrt(long versandeinheit)
        {
            // Each case gets its own file copy, so the two pallets never see each other's lock.
            var file = PalDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "pal-sperren-seed.sql") });
            using (var man = PalDatabase.Open(file))
            {
                var prms = new NamedParameters();
                // Every macro parameter is passed as text. The reason "6" given here is the
                // Sperrgrund the assertion expects back.
                foreach (var p in new[] { ("_Versandeinheit", versandeinheit.ToString()), ("_Belegjahr", "2026"), ("_Sperrgrund", "6"),
                    ("_SperrgrundBezeichnung", "Fremdkoerper"), ("_Massnahme", "Nachsortieren"), ("_Kommentar", "Glas") })
                    prms.Add(new NamedParameter(p.Item1, p.Item2));
                // A cancelled run fails the test, with the macro's message as the reason.
                new ChargeVersandeinheitSperren().Run(man, prms, out var cancel, out var msg);
                Assert.False(cancel, msg);
                // The tuple maps the columns by position, FreigabeStatus first and Sperrgrund
                // second, so ((short)1, (short)6) means locked for reason 6.
                var pal = man.MainDevice.RealConnection.QueryFirst<(short, short)>(
                    "SELECT FreigabeStatus, Sperrgrund FROM abaPaletten WHERE Mandant = 1 AND Versandeinheit = @versandeinheit AND Belegjahr = 2026",
                    new { versandeinheit }, man.MainDevice.RealTransaction);
                Assert.Equal(((short)1, (short)6), pal);
            }
        }

        // RNZ-20: a pallet given a special release (4) and then its special releases withdrawn, both without requery, ends
        // locked (1), not special-released again.
        [Fact]
        public void ResetSonderfreigabe_PaletteGesperrt()
        {
            var file = PalDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "pal-sperren-seed.sql") });
            using (var man = PalDatabase.Open(file))
            {
                // Each call builds a new FreigabeManager on the same session and reads the status
                // right after it. ReQueryNewStatus false is the case under test.
                short Set(belnetor.RENROZO.FreigabeStatusCommand cmd)
                {
                    new belnetor.Sage100.Wawi.RENROZO.Paletten.FreigabeManager(man).SetFreigabeStatus(new belnetor.RENROZO.Paletten.FreigabeCommandItem
                    {
                        Mandant = 1, Versandeinheit = 340123450000001014, BelegJahr = 2026, FreigabeStatusNeu = cmd, Grund = 1, GrundBezeichnung = "Kunde",
                        Benutzer = "sa", StatusBenutzer = "sa", StatusDatum = DateTime.Now, ReQueryNewStatus = false
                    });
                    return man.MainDevice.RealConnection.QueryFirst<short>(
                        "SELECT FreigabeStatus FROM abaPaletten WHERE Mandant = 1 AND Versandeinheit = 340123450000001014 AND Belegjahr = 2026", null, man.MainDevice.RealTransaction);
                }
                // Step one: the special release leaves status 4.
                Assert.Equal(4, Set(belnetor.RENROZO.FreigabeStatusCommand.Sonderfreigabe));
                // Step two: withdrawing it from that state leaves 1 (locked), not 4 again.
                Assert.Equal(1, Set(belnetor.RENROZO.FreigabeStatusCommand.ResetSonderfreigabe));
            }
        }
    }
}
