/*
 * Checks how each scale driver behaves when WaageProviderFactory builds it from a ScaleRig row.
 * The driver talks TCP to a ScaleStandIn whose Load, Tare and Silent the tests set and read back.
 * Weighing, tare preset, tare clear, tare compensation and piece counting all go through the Waage
 * API. The expected weights follow by plain arithmetic from the load each test sets.
 */
using System;
using belnetor.Waage.Core;
using Xunit;

namespace Waage.Tests
{
    // SCALE-05/06/08..13: each driver through WaageProviderFactory against the stand-in
    public class DriverTests
    {
        /// <summary>
        /// Checks that a reading succeeded and carries the given gross, tare and net weights.
        /// </summary>
        private static void AssertWeights(WaageReply reply, decimal gross, decimal tare, decimal net)
        {
            Assert.Equal(MessageType.OK, reply.MessageType);
            Assert.Equal(gross, reply.GewichtLesenReply.Bruttogewicht);
            Assert.Equal(tare, reply.GewichtLesenReply.Taragewicht);
            Assert.Equal(net, reply.GewichtLesenReply.Nettogewicht);
        }

        [Fact]
        public void Bosche_reads_tares_presets_clears_and_counts()
        {
            using (var rig = new ScaleRig("bosche", ScaleRig.Bosche, 12.5m))
            {
                var w = rig.Waage;
                // A new rig starts with no tare, so gross and net both equal the load.
                AssertWeights(w.WiegenInBewegung(), 12.5m, 0m, 12.5m);
                Assert.Equal(MessageType.OK, w.Tara(2.5m).MessageType);
                // The net of 10 is the gross of 12.5 minus the preset tare of 2.5.
                AssertWeights(w.Wiegen(false, 0, null, null, 0, 0), 12.5m, 2.5m, 10m);
                // Tara(0) clears the tare on the scale, while TaraAusgleich takes the whole
                // current load of 12.5 as tare.
                w.Tara(0m);
                Assert.Equal(0m, rig.Scale.Tare);
                w.TaraAusgleich();
                Assert.Equal(12.5m, rig.Scale.Tare);
                w.Tara(0m);

                // 50 pieces at a load of 12.5 give a piece weight of 0.25, so the reading counts
                // 50; fixing the piece weight at 0.5 halves the count to 25.
                Assert.Equal(MessageType.OK, w.StueckgewichtBerechnen(50).MessageType);
                Assert.Equal(50m, w.WiegenInBewegung().GewichtLesenReply.Anzahl);
                w.StueckgewichtFestliegen(0.5m);
                Assert.Equal(25m, w.WiegenInBewegung().GewichtLesenReply.Anzahl);
                rig.Scale.Load = 0m;
                Assert.Equal(MessageType.Error, w.StueckgewichtBerechnen(10).MessageType);
            }
        }

        [Fact]
        public void Kern_tares_only_at_the_current_gross_and_clears_on_an_empty_scale()
        {
            using (var rig = new ScaleRig("kern", ScaleRig.Kern, 1.234m))
            {
                var w = rig.Waage;
                Assert.Equal(1.234m, w.WiegenInBewegung().GewichtLesenReply.Nettogewicht);
                // This driver refuses a tare of 1 while the gross is 1.234, and accepts only the
                // current gross.
                Assert.Equal(MessageType.Error, w.Tara(1m).MessageType);
                Assert.Equal(MessageType.OK, w.Tara(1.234m).MessageType);
                Assert.Equal(0m, w.Wiegen(false, 0, null, null, 0, 0).GewichtLesenReply.Nettogewicht);
                // Tara(0) succeeds while the net reads 0, but the tare of 1.234 stays: at a load
                // of 0.5 the net is 0.5 − 1.234 = −0.734, and at that negative net Tara(0) is
                // refused.
                Assert.Equal(MessageType.OK, w.Tara(0m).MessageType);
                rig.Scale.Load = 0.5m;
                Assert.Equal(-0.734m, w.WiegenInBewegung().GewichtLesenReply.Nettogewicht);
                Assert.Equal(MessageType.Error, w.Tara(0m).MessageType);
            }
        }

        [Fact]
        public void Kern_kxs_tares_and_zeroes()
        {
            using (var rig = new ScaleRig("kxs", ScaleRig.KernKxs, 3m))
            {
                var w = rig.Waage;
                // A tare of 3 at load 3 makes the net at load 4 equal to 1.
                Assert.Equal(MessageType.OK, w.Tara(3m).MessageType);
                rig.Scale.Load = 4m;
                Assert.Equal(1m, w.WiegenInBewegung().GewichtLesenReply.Nettogewicht);
                // Tara(0) brings the net to 0 at load 4; tare compensation at load 6 then leaves a
                // tare of 2 on the scale, which is 6 − 4.
                Assert.Equal(MessageType.OK, w.Tara(0m).MessageType);
                Assert.Equal(0m, w.WiegenInBewegung().GewichtLesenReply.Nettogewicht);
                rig.Scale.Load = 6m;
                w.TaraAusgleich();
                Assert.Equal(2m, rig.Scale.Tare);
            }
        }

        [Fact]
        public void Mettler_weighs_through_the_alibi_memory_and_presets_and_clears_tare()
        {
            using (var rig = new ScaleRig("mettler", ScaleRig.Mettler, 2.054m))
            {
                var w = rig.Waage;
                // The net of 1.979 is the gross of 2.054 minus the preset tare of 0.075.
                Assert.Equal(MessageType.OK, w.Tara(0.075m).MessageType);
                var reply = w.Wiegen(false, 0, null, null, 0, 0);
                AssertWeights(reply, 2.054m, 0.075m, 1.979m);
                // The raw reply is an alibi memory record, and the first weighing gets ident
                // number 1.
                Assert.StartsWith("AMR A", reply.Reply);
                Assert.Equal(1, reply.GewichtLesenReply.IdentNummer);

                Assert.Equal(MessageType.OK, w.Tara(0m).MessageType);
                Assert.Equal(0m, w.WiegenInBewegung().GewichtLesenReply.Taragewicht);
                w.TaraAusgleich();
                Assert.Equal(2.054m, rig.Scale.Tare);
                Assert.Equal(MessageType.Error, w.Tara(5000m).MessageType);
            }
        }

        [Fact]
        public void Rhewa_reads_ident_and_tares_by_key_hand_and_clear()
        {
            using (var rig = new ScaleRig("rhewa", ScaleRig.Rhewa, 12.5m))
            {
                var w = rig.Waage;
                // The first weighing carries ident number 1.
                Assert.Equal(1, w.Wiegen(false, 0, null, null, 0, 0).GewichtLesenReply.IdentNummer);
                Assert.Equal(MessageType.OK, w.Tara(2.5m).MessageType);
                AssertWeights(w.WiegenInBewegung(), 12.5m, 2.5m, 10m);
                // After the tare is cleared, tare compensation takes the full 12.5, so the net
                // drops to 0.
                Assert.Equal(MessageType.OK, w.Tara(0m).MessageType);
                Assert.Equal(MessageType.OK, w.TaraAusgleich().MessageType);
                AssertWeights(w.WiegenInBewegung(), 12.5m, 12.5m, 0m);
                Assert.Equal(MessageType.Error, w.Tara(5000m).MessageType);
            }
        }

        [Fact]
        public async System.Threading.Tasks.Task Send_with_notification_to_a_silent_scale_ends_at_the_connection_timeout()
        {
            using (var rig = new ScaleRig("rhewa", ScaleRig.Rhewa, 1m))
            {
                // The scale accepts the connection and requests but never answers them.
                rig.Scale.Silent = true;
                // The helper is built directly with a 300 ms timeout; the 5000 ms delay guards the
                // test, so a send that never returns makes Assert.Same fail instead of hanging.
                var helper = new TCPIPHelper(TCPIPConnection.FromConnectionString($"IPAddress=127.0.0.1;Port={rig.Scale.Port};Timeout=300"));
                var send = System.Threading.Tasks.Task.Run(() => helper.SendCommandWithNotification("<FT>"));
                Assert.Same(send, await System.Threading.Tasks.Task.WhenAny(send, System.Threading.Tasks.Task.Delay(5000)));
                // The faulted task holds an AggregateException whose inner exception must be the
                // TimeoutException.
                Assert.IsType<TimeoutException>(send.Exception?.InnerException);
            }
        }

        [Fact]
        public void S7_reads_the_weight_over_its_two_ports_and_refuses_tare()
        {
            // This rig reserves two adjacent ports, which the driver reads the weight over.
            using (var rig = new ScaleRig("s7", ScaleRig.S7, 12.345m))
            {
                Assert.Equal(12.345m, rig.Waage.Wiegen(false, 0, null, null, 0, 0).GewichtLesenReply.Nettogewicht);
                rig.Scale.Load = 1m;
                Assert.Equal(1m, rig.Waage.WiegenInBewegung().GewichtLesenReply.Bruttogewicht);
                // Tare is not supported by this driver, which throws instead of returning an error
                // reply.
                Assert.Throws<NotSupportedException>(() => rig.Waage.Tara(1m));
            }
        }
    }
}
