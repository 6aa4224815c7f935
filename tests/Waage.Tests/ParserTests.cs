/*
 * Feeds raw reply strings straight into each driver's reply parser, without any network, to fix
 * which formats the drivers accept. It also fixes which replies come back as MessageType.Error and
 * which as null. The last three tests use real sockets to check the timeout and retry paths.
 */
using System;
using belnetor.Waage.Core;
using belnetor.Waage.Kern;
using Xunit;

namespace Waage.Tests
{
    // the reply rules the drivers rest on, and their error paths
    public class ParserTests
    {
        /// <summary>
        /// Each line is 19 characters long: a 3-character sign field, a 12-character value field,
        /// then "kg" with CR LF; the sign field makes the first value −1.234.
        /// </summary>
        [Theory]
        [InlineData(" - " + "      1.234 " + "kg\r\n", -1.234)]
        [InlineData(" + " + "     12.5M0 " + "kg\r\n", 12.5)]
        public void Kern_reads_the_signed_19_character_line(string reply, decimal expected)
        {
            Assert.Equal(expected, KernReplyParser.ParseReply("s", reply, true).GewichtLesenReply.Nettogewicht);
        }

        [Fact]
        public void Kern_resends_on_a_wrong_length_and_fails_on_ERROR()
        {
            // Replies of the wrong length give null rather than an error reply, while "error 03"
            // becomes MessageType.Error.
            Assert.Null(KernReplyParser.ParseReply("s", "+ 1.234 kg\r\n", true));
            Assert.Null(KernReplyParserKxsTm.ParseReply("S\r\n", " 1.234 kg\r\n", true));
            Assert.Equal(MessageType.Error, KernReplyParser.ParseReply("t", "error 03", false).MessageType);
            // The KxsTm parser accepts a line that starts with W001 before the signed value.
            Assert.Equal(-1.234m, KernReplyParserKxsTm.ParseReply("S\r\n", "W001 -    1.234 kg\r\n", true).GewichtLesenReply.Nettogewicht);
        }

        [Fact]
        public void Bosche_rejects_short_replies_and_takes_net_from_gross_without_tare()
        {
            // A reply with too few ';' fields is an error.
            Assert.Equal(MessageType.Error, belnetor.Waage.Bosche.MCIReplyParser.ParseReply("CNT.MDFA", "A;0;ST", true).MessageType);
            // With NET and TAR both 0, the net is taken from GRO as 12.500, and this reply is
            // reported as in motion.
            var reply = belnetor.Waage.Bosche.MCIReplyParser.ParseReply("CNT.MDFA", "A;0;MO;x;GRO: 12.500;NET: 0;TAR: 0", true);
            Assert.Equal(12.5m, reply.GewichtLesenReply.Nettogewicht);
            Assert.True(reply.GewichtLesenReply.InBewegung);
        }

        [Theory]
        [InlineData("SX I\r\n")]
        [InlineData("SX +\r\n")]
        [InlineData("SX -\r\n")]
        [InlineData("ES\r\n")]
        [InlineData("SX S B 2.054 kg\r\n")]
        public void Mettler_errors_and_malformed_readings_are_errors(string reply)
        {
            // Error answers and a reading whose fields do not parse both give MessageType.Error.
            Assert.Equal(MessageType.Error, belnetor.Waage.MettlerToledo.ICSS4_ICS6_ReplyParser.ParseGewichtLesen("SX", reply).MessageType);
        }

        [Fact]
        public void Mettler_alibi_record_gives_ident_net_and_tare()
        {
            // Fields are split at ';': the first is the ident number 17, the sixth 1.979 and the
            // eighth the tare 0.075, and the gross of 2.054 is 1.979 + 0.075.
            var alibi = belnetor.Waage.MettlerToledo.ICSS4_ICS6_ReplyParser.ParseAlibi("AMR LAST",
                "AMR A\r\n17 ; 0 ; 1 ; 1 ; 0 ; 1.979 kg ; ; 0.075 kg ; ; kg ; 03.03.2015 ; 14:42:57;\r\n");
            Assert.Equal(17, alibi.GewichtLesenReply.IdentNummer);
            Assert.Equal(2.054m, alibi.GewichtLesenReply.Bruttogewicht);
            // An "AMR I" answer in place of a record is an error.
            Assert.Equal(MessageType.Error, belnetor.Waage.MettlerToledo.ICSS4_ICS6_ReplyParser.ParseAlibi("AMR LAST", "AMR I\r\n").MessageType);
        }

        [Theory]
        [InlineData("<FT>", "<FT!>")]
        [InlineData("<FT>", "<FT\">")]
        [InlineData("<FT>", "<FT%!>")]
        [InlineData("<FT>", "<FT#>")]
        [InlineData("<FT>", "<FT>")]
        [InlineData("<GB7><Fa>", "12.5<GN><Fa>\r\n")]
        public void Rhewa_error_endings_short_and_malformed_replies_are_errors(string request, string reply)
        {
            // The third argument is false only for the plain <FT> request; the bare <FT> echo
            // fails too, as does a reply carrying <GN> for a <GB7> request.
            Assert.Equal(MessageType.Error, belnetor.Waage.Rhewa.WaageReplyParser.ParseReply(request, reply, request != "<FT>").MessageType);
        }

        [Fact]
        public void S7_needs_exactly_19_characters()
        {
            // The first reply has 15 characters and gives null; the second has 19, and its −500
            // reads as −0.5.
            Assert.Null(belnetor.Waage.S7.S7ReplyParser.ParseReply("ZN01", "ZN01SAWP 12345\r"));
            Assert.Equal(-0.5m, belnetor.Waage.S7.S7ReplyParser.ParseReply("ZN01", "ZN01SAWP      -500\r").GewichtLesenReply.Nettogewicht);
        }

        [Fact]
        public void A_scale_that_cannot_be_reached_gives_a_timeout_error()
        {
            // FreePort releases the port it finds, so nothing listens there and the 500 ms timeout
            // ends the read.
            var kern = WaageProviderFactory.CreateCommunicationProvider(ScaleRig.KernKxs, $"IPAddress=127.0.0.1;Port={ScaleRig.FreePort()};Timeout=500");
            var reply = kern.WiegenInBewegung();
            Assert.Equal(MessageType.Error, reply.MessageType);
            Assert.Equal("Timeout.", reply.Message);
        }

        [Fact]
        public void A_silent_scale_gives_an_error_after_the_retries()
        {
            using (var rig = new ScaleRig("bosche", ScaleRig.Bosche, 1m))
            {
                rig.Scale.Silent = true;
                var reply = rig.Waage.WiegenInBewegung();
                Assert.Equal(MessageType.Error, reply.MessageType);
                // Three requests reached the silent scale, so the driver sent the request more
                // than once before it returned the error.
                Assert.Equal(3, rig.Scale.Received.Count);
            }
        }

        [Fact]
        public async System.Threading.Tasks.Task A_kxs_scale_that_connects_but_never_answers_gives_a_timeout_error()
        {
            using (var rig = new ScaleRig("kxs", ScaleRig.KernKxs, 1m))
            {
                rig.Scale.Silent = true;
                // The read runs on a task guarded by a 15 s delay, so a hang fails the test
                // instead of blocking it.
                var read = System.Threading.Tasks.Task.Run(() => rig.Waage.WiegenInBewegung());
                Assert.Same(read, await System.Threading.Tasks.Task.WhenAny(read, System.Threading.Tasks.Task.Delay(15000)));
                Assert.Equal("Timeout.", (await read).Message);
            }
        }
    }
}
