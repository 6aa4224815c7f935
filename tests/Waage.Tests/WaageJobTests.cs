/*
 * Runs the Waage model through a ScaleRig, which pairs a driver with a scale object whose Load and
 * Tare the tests set and read, and with a database holding the abaWaageProtokoll log. Wiegen,
 * Zuwiegen, ReferenzAnzahl and Zaehlen are checked through the replies and rows they produce. Each
 * later weighing depends on the scale state left by the call before it, so the steps within a test
 * must keep their order.
 */
using System;
using System.Threading;
using belnetor.Waage.Core;
using Xunit;

namespace Waage.Tests
{
    // SCALE-02..07: the Waage model over a driver, the stand-in and the abaWaageProtokoll log
    public class WaageJobTests
    {
        [Fact]
        public void Weighing_is_logged_and_a_reference_weighing_tares_by_its_gross()
        {
            using (var rig = new ScaleRig("rhewa", ScaleRig.Rhewa, 12m))
            {
                // The first log row gets ProtokollId 1, and the query checks that it stores gross
                // 12 for machine PC1 with DruckEtikett -1 after the call with true.
                var first = rig.Waage.Wiegen(true, 0, "memo", "PC1", 7, 3);
                Assert.Equal(1, first.GewichtLesenReply.ProtokollId);
                Assert.Equal(12m, Convert.ToDecimal(rig.Scalar("SELECT Bruttogewicht FROM abaWaageProtokoll WHERE ProtokollId = 1 AND MachineId = 'PC1' AND DruckEtikett = -1")));

                rig.Scale.Load = 15m;
                // Against reference 1 with load 15, the net is 15 - 12 = 3, and the new row
                // records ReferenceId 1.
                var added = rig.Waage.Wiegen(false, first.GewichtLesenReply.ProtokollId, null, null, 0, 0);
                Assert.Equal(3m, added.GewichtLesenReply.Nettogewicht);
                Assert.Equal(1L, rig.Scalar("SELECT ReferenceId FROM abaWaageProtokoll WHERE ProtokollId = 2"));

                // weight taken away: tare cleared, net = reference gross - new gross
                rig.Scale.Load = 9.5m;
                // Load 9.5 is below the reference gross 12, so the net is 12 - 9.5 = 2.5 and the
                // scale's tare ends at 0.
                var taken = rig.Waage.Wiegen(false, first.GewichtLesenReply.ProtokollId, null, null, 0, 0);
                Assert.Equal(2.5m, taken.GewichtLesenReply.Nettogewicht);
                Assert.Equal(0m, rig.Scale.Tare);

                // A reference id with no log row raises ArgumentException instead of returning an
                // error reply.
                Assert.Throws<ArgumentException>(() => rig.Waage.Wiegen(false, 99, null, null, 0, 0));
            }
        }

        [Fact]
        public void Weight_taken_away_is_logged_with_the_corrected_net_and_its_log_id()
        {
            using (var rig = new ScaleRig("rhewa", ScaleRig.Rhewa, 12m))
            {
                var first = rig.Waage.Wiegen(false, 0, null, null, 0, 0);
                rig.Scale.Load = 9.5m;
                var taken = rig.Waage.Wiegen(false, first.GewichtLesenReply.ProtokollId, null, null, 0, 0);
                // The taken-away weighing still writes its own row, id 2, and that row stores the
                // corrected net of 2.5.
                Assert.Equal(2, taken.GewichtLesenReply.ProtokollId);
                Assert.Equal(2.5m, Convert.ToDecimal(rig.Scalar("SELECT Nettogewicht FROM abaWaageProtokoll WHERE ProtokollId = 2")));
            }
        }

        [Fact]
        public void Zuwiegen_tares_the_new_gross()
        {
            using (var rig = new ScaleRig("rhewa", ScaleRig.Rhewa, 5m))
            {
                // Zuwiegen at load 5 reports net 5 and tares it, so at load 7 the next plain
                // Wiegen gives 7 - 5 = 2.
                Assert.Equal(5m, rig.Waage.Zuwiegen(false, 0, null, null, 0, 0).GewichtLesenReply.Nettogewicht);
                rig.Scale.Load = 7m;
                Assert.Equal(2m, rig.Waage.Wiegen(false, 0, null, null, 0, 0).GewichtLesenReply.Nettogewicht);
            }
        }

        [Fact]
        public void Reference_count_then_counting_by_the_logged_reference()
        {
            using (var rig = new ScaleRig("kxs", ScaleRig.KernKxs, 2.5m))
            {
                // 10 pieces weighing 2.5 give a reference piece weight of 2.5 / 10 = 0.25, stored
                // under the key R1.
                var reference = rig.Waage.ReferenzAnzahl(10, "R1", false);
                Assert.Equal(0.25m, reference.GewichtLesenReply.ReferenzGewicht);

                rig.Scale.Load = 5m;
                // At load 5 the count is 5 / 0.25 = 20. An unknown key such as R2 comes back as a
                // reply of type Error, not as an exception.
                Assert.Equal(20m, rig.Waage.Zaehlen("R1", false, null, "PC1", 0, 0).GewichtLesenReply.Anzahl);
                Assert.Equal(MessageType.Error, rig.Waage.Zaehlen("R2", false, null, "PC1", 0, 0).MessageType);
            }
        }

        [Fact]
        public void Status_notifications_carry_the_live_weight_until_stopped()
        {
            using (var rig = new ScaleRig("kxs", ScaleRig.KernKxs, 4.2m))
            using (var got = new ManualResetEventSlim())
            {
                WaageReply seen = null;
                // Only the first reply is kept, because the handler can fire again before
                // StopNotifyStatus takes effect.
                rig.Waage.NotificationRecieved += (s, e) => { if (seen == null) { seen = e.WaageReply; got.Set(); } };
                rig.Waage.ShowStatus(50);
                // Waits at most five seconds for the first notification before notifications are
                // stopped.
                Assert.True(got.Wait(5000));
                rig.Waage.StopNotifyStatus();
                Assert.Equal(4.2m, seen.GewichtLesenReply.Bruttogewicht);
            }
        }

        [Fact]
        public void VerpackV_commands_stay_refused_by_the_tcp_drivers()
        {
            using (var rig = new ScaleRig("mettler", ScaleRig.Mettler, 1m))
            {
                Assert.Throws<NotSupportedException>(() => rig.Waage.VerpackVStart("1"));
                Assert.Throws<NotSupportedException>(() => rig.Waage.VerpackVEnd("1"));
            }
        }
    }
}
