/*
 * Checks that WaageProviderFactory reads scale rows from abaWaage, lists and filters them by their
 * active flag, and creates each driver from the provider name stored in the row.
 */
using System;
using System.Linq;
using belnetor.Waage.Core;
using Xunit;

namespace Waage.Tests
{
    // SCALE-01: scale configuration from abaWaage, driver created by its ProviderName
    public class FactoryTests
    {
        [Fact]
        public void Scales_are_loaded_listed_and_connected_from_abaWaage()
        {
            using (var rig = new ScaleRig("kxs", ScaleRig.KernKxs, 1.5m))
            {
                // Scale 2 is stored with Aktiv 0, next to scale 1, which the rig adds with -1.
                rig.AddWaage(2, "Alt", ScaleRig.Rhewa, "IPAddress=127.0.0.1;Port=1;WaageNummer=2", 0);

                // GetWaagen lists both rows, while GetAvailableWaage returns only the active one.
                Assert.Equal(new[] { 1, 2 }, WaageProviderFactory.GetWaagen("test", rig.Connection, 1).Select(w => w.WaageId));
                Assert.Equal("Waage 1", Assert.Single(WaageProviderFactory.GetAvailableWaage(1, rig.Connection)).Value);
                Assert.Equal(rig.Scale.Port, WaageProviderFactory.GetTcpIpConnection(rig.Connection, 1, 1).Port);
                Assert.Equal(30m, rig.Waage.MaxGewicht);
                Assert.Equal(1.5m, rig.Waage.Wiegen(false, 0, null, null, 0, 0).GewichtLesenReply.Nettogewicht);
                // Assert.Throws accepts only the exact Exception type, not a subclass, for the
                // unknown scale ID 9.
                Assert.Throws<Exception>(() => WaageProviderFactory.GetWaage("test", rig.Connection, 1, 9));
            }
        }

        [Fact]
        public void Every_listed_driver_is_created_from_its_stored_name()
        {
            var providers = ProviderHelper.Get();

            // Six providers are listed; each stored name puts the assembly first and the full type
            // name after the comma.
            Assert.Equal(6, providers.Count);
            Assert.Contains(providers, p => p.DisplayName == "Mettler Toledo ICS4(6)" && p.Assembly == ScaleRig.Mettler);
            foreach (var p in providers)
                Assert.NotNull(WaageProviderFactory.CreateCommunicationProvider(p.Assembly, "IPAddress=127.0.0.1;Port=1"));
            // A stored name that points at the logger type is rejected with ArgumentException.
            Assert.Throws<ArgumentException>(() => WaageProviderFactory.CreateCommunicationProvider("belnetor.Waage, belnetor.Waage.Core.ProtokollLoggerMock", ""));
        }
    }
}
