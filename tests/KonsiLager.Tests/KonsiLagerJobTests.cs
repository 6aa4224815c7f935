/*
 * Tests the consignment stock module against the delivery note with BelID 2 in seeded databases.
 * Some tests call its booking engine, handlers and macros directly. Others run the host with the
 * module's plug-in DLLs through KonsiLagerDatabase.Run and then reopen the file to check the
 * stored bookings, links, pallets and bin stock. RunEngine builds the engine from the factory and
 * requires Prepare, then Execute, and no cancellation.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.KonsiLager.GARRITIX;
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using belnetor.Sage100.Wawi.KonsiLager.RealTimeData.Macros.Grundlagen;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace KonsiLager.Tests
{
    public class KonsiLagerJobTests
    {
        /// <summary>
        /// Plug-in file names are resolved against the test output folder by
        /// KonsiLagerDatabase.Run.
        /// </summary>
        private static readonly string[] Plugins = { "belnetor.Sage100.Wawi.KonsiLager.GARRITIX.dll" };

        private static Beleg Lieferschein(Mandant man)
        {
            var beleg = new Beleg(man, Erfassungsart.Verkauf);
            // Each call loads a fresh copy of document 2, so a save and a later delete work on
            // separate instances.
            Assert.True(beleg.Load(2));
            return beleg;
        }

        private static void RunEngine(Mandant man, L listId, Beleg beleg, BelegPosition position = null)
        {
            // The factory gets the document context with the chosen event id; the optional
            // position is passed as null when the whole document is meant.
            using (var engine = KonsiBuildFactory.GetBuildEngine(man, new GarritixContextBeleg(man, listId, beleg), beleg, position, new ApplicationStateInfo(), true, false))
            {
                engine.Prepare();
                engine.Execute();
                // The error summary becomes the assertion message, so a cancelled run shows why it
                // failed.
                Assert.False(engine.Cancel, engine.Errors.GetDescriptionSummary());
            }
        }

        // KONSI-01: the delivery note of customer D100 (VVL, Konsi bin KONSI-BERGER, movement type ZM) is saved: the engine
        // the factory builds for the saved positions books 36 x A-100 from HL-01's position to the Konsi bin under a job
        // of its own and links the booking to the position and its source bin.
        [Fact]
        public void BelegSave_BooksPositionToKonsiBin()
        {
            using (var man = KonsiLagerDatabase.Open(KonsiLagerDatabase.NewFile("konsi-seed.sql")))
            {
                RunEngine(man, L.BelegPositionLVSave, Lieferschein(man));
                var b = man.MainDevice.QueryFirstOrDefault<dynamic>("select BuchungsID, Bewegungsart, ZielLPKennung, MengeLager, Referenz from ELBELORLagerplatzbuchungen where Mandant = 1");
                Assert.Equal("ZM", (string)b.Bewegungsart);
                // The target bin id is 2, the Konsi bin, while the link below records bin 1 as the
                // source.
                Assert.Equal(2L, (long)b.ZielLPKennung);
                Assert.Equal(36m, Convert.ToDecimal(b.MengeLager));
                Assert.Equal("6001", (string)b.Referenz);
                Assert.Equal("Konsi-Lager: Lieferschein (6001) - D100", man.MainDevice.QueryFirstOrDefault<string>("select Standardtext from ELBELORLagerplatzbuchungenJobs where Mandant = 1"));
                // The Konsi bin now holds the full 36 pieces moved by the booking.
                Assert.Equal(36m, man.MainDevice.QueryFirstOrDefault<decimal>("select Bestand from ELBELORLagerplatzbestaende where Mandant = 1 and PlatzID = 2 and Artikelnummer = 'A-100'"));
                var link = man.MainDevice.QueryFirstOrDefault<dynamic>("select BelPosId, BelPosStId, Erfassungsart, LagerplatzId, BuchungsId from abaKonsiLagerplatzBuchung where Mandant = 1");
                Assert.Equal(201L, (long)link.BelPosId);
                Assert.Equal(0L, (long)link.BelPosStId);
                Assert.Equal(1L, (long)link.LagerplatzId);
                // The link must point to the same booking that was written above.
                Assert.Equal((long)b.BuchungsID, (long)link.BuchungsId);
            }
        }

        // KONSI-01 (delete): deleting the position takes the Konsi booking back and removes its link.
        [Fact]
        public void BelegDelete_RemovesKonsiBookingAndLink()
        {
            using (var man = KonsiLagerDatabase.Open(KonsiLagerDatabase.NewFile("konsi-seed.sql")))
            {
                RunEngine(man, L.BelegPositionLVSave, Lieferschein(man));
                // The delete runs on a freshly loaded document after the save has committed its
                // booking and link.
                RunEngine(man, L.LagerjournalPositionDelete, Lieferschein(man));
                Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from abaKonsiLagerplatzBuchung where Mandant = 1"));
                // The Konsi bin's stock falls back to 0 once the booking is taken back.
                Assert.Equal(0m, man.MainDevice.QueryFirstOrDefault<decimal>("select Bestand from ELBELORLagerplatzbestaende where Mandant = 1 and PlatzID = 2 and Artikelnummer = 'A-100'"));
            }
        }

        // KONSI-01 through 070's handler (host runner): the save books the Konsi transfer; a parked document and a document
        // without a Konsi bin pass without a booking.
        [Fact]
        public void GarritixHandler_BooksOrSkips()
        {
            var file = KonsiLagerDatabase.NewFile("konsi-seed.sql");
            // Both events run in a single host call on BelID 2, which must end with exit code 0.
            Assert.Equal(0, KonsiLagerDatabase.Run(file, Plugins, "garritix", "VkBelegSaveConfirmation+VkBelegAfterSave", "BelID=2"));
            using (var man = KonsiLagerDatabase.Open(file))
            {
                Assert.Equal(1, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from abaKonsiLagerplatzBuchung where Mandant = 1 and BelPosId = 201"));
                // Links and bookings are removed so the checks below start from no bookings.
                man.MainDevice.Execute("delete from abaKonsiLagerplatzBuchung");
                man.MainDevice.Execute("delete from ELBELORLagerplatzbuchungen");
                var handler = new GarritixHandler();
                var geparkt = Lieferschein(man);
                geparkt.Speichermode = BelegSpeicherstatus.SpeichermodusGeparkt;
                // A parked document must still be accepted by the handler.
                Assert.True(handler.Entry(new GarritixContextBelegBeforeSave(man, L.VkBelegSaveConfirmation, geparkt)));

                man.MainDevice.Execute("delete from abaKonsiLagerAdresse");
                // With no Konsi address row the document has no Konsi bin, yet the handler still
                // returns true.
                Assert.True(handler.Entry(new GarritixContextBelegBeforeSave(man, L.VkBelegSaveConfirmation, Lieferschein(man))));
                // Zero bookings after both entries shows that neither the parked nor the
                // address-less document booked anything.
                Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from ELBELORLagerplatzbuchungen"));
            }
        }

        // KONSI-03: with RENROZO installed 070's save reaches 072's pallet variant: the Konsi transfer (KU, HL-01 -> Konsi bin)
        // carries the position's pallet under its booking; the document's delete takes the booking back.
        [Fact]
        public void GarritixHandler_PalettenVariante()
        {
            var file = KonsiLagerDatabase.NewFile("konsi-seed.sql", "konsi-paletten-seed.sql");
            // Loading the second plug-in alongside the first changes the booking to the pallet
            // variant.
            var plugins = new[] { "belnetor.Sage100.Wawi.KonsiLager.GARRITIX.dll", "belnetor.Sage100.Wawi.KonsiLager.RENROZO.dll" };
            Assert.Equal(0, KonsiLagerDatabase.Run(file, plugins, "garritix", "VkBelegSaveConfirmation+VkBelegAfterSave", "BelID=2"));
            using (var man = KonsiLagerDatabase.Open(file))
            {
                var b = man.MainDevice.QueryFirstOrDefault<dynamic>("select BuchungsID, Bewegungsart, HerkunftsLPKennung, ZielLPKennung from ELBELORLagerplatzbuchungen where Mandant = 1");
                Assert.Equal("KU", (string)b.Bewegungsart);
                Assert.Equal(2L, (long)b.ZielLPKennung);
                // The pallet row is found by the booking's id, tying the pallet to this particular
                // transfer.
                Assert.Equal(340123450000009017L, man.MainDevice.QueryFirstOrDefault<long>("select Versandeinheit from abaLagerPaletten where Mandant = 1 and BuchungsID = " + (long)b.BuchungsID));
            }
            // A separate host run with the pre-save event on the same file takes the booking back.
            Assert.Equal(0, KonsiLagerDatabase.Run(file, plugins, "garritix", "VkBelegAfterPreSave", "BelID=2"));
            using (var man = KonsiLagerDatabase.Open(file))
            {
                Assert.Equal(0, man.MainDevice.QueryFirstOrDefault<int>("select count(*) from ELBELORLagerplatzbuchungen where Mandant = 1"));
                // The source bin's stock is back at 36 after the reversal.
                Assert.Equal(36m, man.MainDevice.QueryFirstOrDefault<decimal>("select Bestand from ELBELORLagerplatzbestaende where Mandant = 1 and PlatzID = 1 and Artikelnummer = 'A-100'"));
            }
        }

        // KONSI-02: setting the article on a position of D100's delivery note presets the Konsi bin; a document type without a Konsi entry keeps its bins.
        [Fact]
        public void UebernahmeLagerplatz_PresetsKonsiBin()
        {
            using (var man = KonsiLagerDatabase.Open(KonsiLagerDatabase.NewFile("konsi-seed.sql")))
            {
                var handler = new GarritixHandlerKonsiLagerUebernahmeLagerplatz();
                var beleg = Lieferschein(man);
                Assert.True(handler.Entry(new GarritixContextBelegPosition(man, L.VkBelegPositionSetArtikel, beleg.Positionen[0])));
                // After the article is set, the position's only bin is the Konsi bin with handle
                // 2.
                Assert.Equal(2, beleg.Positionen[0].Lagerplatz.Single().PlatzHandle);
                Assert.Equal("KONSI-BERGER", beleg.Positionen[0].Lagerplatz.Single().Kurzbezeichnung);

                // Changing the document type on the Konsi address means it no longer matches this
                // delivery note.
                man.MainDevice.Execute("update abaKonsiLagerAdresse set Belegart = 'VVR'");
                var andereArt = Lieferschein(man);
                Assert.True(handler.Entry(new GarritixContextBelegPosition(man, L.VkBelegPositionSetArtikel, andereArt.Positionen[0])));
                // Without a matching entry the position keeps bin 1.
                Assert.Equal(1, andereArt.Positionen[0].Lagerplatz.Single().PlatzHandle);
            }
        }

        // KONSI-04: the registration opens the licence edit of the Konsilager app, which the licence library refuses; an
        // unknown method is cancelled.
        [Fact]
        public void Registrierung_IsRefused()
        {
            using (var man = KonsiLagerDatabase.Open(KonsiLagerDatabase.NewFile("konsi-seed.sql")))
            {
                var prms = new NamedParameters();
                prms.Add(new NamedParameter("_MethodName", "Registrierung"));
                // The macro reports its result through the out parameters cancel and msg rather
                // than by throwing.
                new MacroRegistrierungOeffnen().Run(man, prms, out var cancel, out var msg);
                Assert.True(cancel);
                Assert.False(string.IsNullOrEmpty(msg));

                var falsch = new NamedParameters();
                falsch.Add(new NamedParameter("_MethodName", "Loeschen"));
                // An unknown method name also cancels, and the message names the method.
                new MacroRegistrierungOeffnen().Run(man, falsch, out cancel, out msg);
                Assert.True(cancel);
                Assert.Contains("Loeschen", msg);
            }
        }
    }
}
