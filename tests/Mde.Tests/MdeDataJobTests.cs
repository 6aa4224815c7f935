using System;
using System.IO;
using System.Linq;
using belnetor.Mde;
using Xunit;

namespace Mde.Tests
{
    /// <summary>The MDE data jobs of 010 (MDE-01…03) on data/mde-seed.sql: target document ERP/2612170001, the goods
    /// receipt MDE01/7/2612180001 captured against it (2 positions, a batch, 2 serials, a carrier, a picture).</summary>
    public class MdeDataJobTests
    {
        private const long Wareneingang = 2612180001;

        // MDE-01: the host runner's job: deleting the captured goods receipt with "Archiv" first copies it with its
        // positions, references, batches, serials and carriers into the archive set, then removes the standard rows.
        [Fact]
        public void Delete_Archiv_MovesDocumentToArchiveSet()
        {
            var file = MdeDatabase.NewFile();
            Assert.Equal(0, RenlarexHost.Program.Main(new[] { "--db", file, "invoke", "belnetor.Mde.MdeBelegeData.Delete", "1", "7", "MDE01", Wareneingang.ToString(), "Archiv" }));
            using (var man = MdeDatabase.Open(file))
            {
                var conn = man.MainDevice.RealConnection;
                Assert.Null(MdeBelegeData.Get(conn, null, 1, 7, "MDE01", Wareneingang, TableMode.Standard));
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM abaMdeBelegePositionen WHERE MachineID = 'MDE01'")));
                var archiv = MdeBelegeData.Get(conn, null, 1, 7, "MDE01", Wareneingang, TableMode.Archiv);
                Assert.NotNull(archiv);
                Assert.Equal(new[] { "A-100", "A-200" }, archiv.Positionen.Select(p => p.Artikelnummer).OrderBy(a => a).ToArray());
                Assert.Equal(2L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM abaMdeArchivBelPosRefSn WHERE MdeBelID = " + Wareneingang)));
                Assert.Equal("CH-2612", MdeDatabase.Scalar(man, "SELECT Charge FROM abaMdeArchivBelPosRefCh WHERE MdeBelID = " + Wareneingang));
            }
        }

        // MDE-01: a document whose first line was removed on the device is archived with its lines numbered anew;
        // the picture of the remaining line goes with it (line 2 becomes line 1, its picture too).
        [Fact]
        public void Delete_Archiv_RenumberedPositionKeepsItsPicture()
        {
            var file = MdeDatabase.NewFile();
            using (var man = MdeDatabase.Open(file))
            {
                foreach (var table in new[] { "abaMdeBelegePositionen", "abaMdeBelegePositionenReferenz", "abaMdeBelegePositionenReferenzCh", "abaMdeBelegePositionenLadungstraeger" })
                    MdeDatabase.Scalar(man, "DELETE FROM " + table + " WHERE MdeBelID = " + Wareneingang + " AND MdeBelPosID = 1");
                MdeDatabase.Scalar(man, "INSERT INTO abaMdeBelegeBilder (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, Bild, BildTyp, BildText) " +
                    "VALUES (1, 'MDE01', 7, " + Wareneingang + ", 2, X'89504E47', 0, 'Typenschild')");
            }
            Assert.Equal(0, RenlarexHost.Program.Main(new[] { "--db", file, "invoke", "belnetor.Mde.MdeBelegeData.Delete", "1", "7", "MDE01", Wareneingang.ToString(), "Archiv" }));
            using (var man = MdeDatabase.Open(file))
            {
                var archiv = MdeBelegeData.Get(man.MainDevice.RealConnection, null, 1, 7, "MDE01", Wareneingang, TableMode.Archiv);
                var position = Assert.Single(archiv.Positionen);
                Assert.Equal(1, position.MdeBelPosID);
                Assert.Equal("Typenschild", Assert.Single(position.Bilder).BildText);
            }
        }

        // MDE-01: saving a read document again replaces its picture and position carrier rows instead of adding a
        // second copy; two references of one position to the same target position, told apart by their sub-position,
        // keep their own ERP position and processed quantity when written back.
        [Fact]
        public void Save_And_UpdateReferenzen_KeepRowsApart()
        {
            using (var man = MdeDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection;
                MdeBelegeData.Save(conn, null, MdeBelegeData.Get(conn, null, 1, 7, "MDE01", Wareneingang, TableMode.Standard), TableMode.Standard);
                Assert.Equal(1L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM abaMdeBelegeBilder WHERE MdeBelID = " + Wareneingang)));
                Assert.Equal(1L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM abaMdeBelegePositionenLadungstraeger WHERE MdeBelID = " + Wareneingang)));

                MdeDatabase.Scalar(man, "INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, Referenznummer, IstVerarbeitet) " +
                    "VALUES (1, 7, " + Wareneingang + ", 1, 101, 1, 'MDE01', 3, 3, 0, 4711, '4711', 0)");
                var refs = MdeBelegeData.Get(conn, null, 1, 7, "MDE01", Wareneingang, TableMode.Standard).Positionen.Single(p => p.MdeBelPosID == 1).Referenzen;
                Assert.Equal(2, refs.Count);
                foreach (var r in refs)
                {
                    r.BelPosIdELBELOR = 500 + r.ReferenzBelPosStID;
                    r.MengeVerarbeitet = r.Menge;
                }
                MdeBelegePositionenReferenzData.UpdateBelegResults(conn, null, refs);
                MdeBelegePositionenReferenzData.UpdateBelegStatusMengeVerarbeitet(conn, null, refs);
                foreach (var (st, belPosId, menge) in new[] { (0, 500L, 5m), (1, 501L, 3m) })
                {
                    var where = " FROM abaMdeBelegePositionenReferenz WHERE MdeBelID = " + Wareneingang + " AND MdeBelPosID = 1 AND ReferenzBelPosStID = " + st;
                    Assert.Equal(belPosId, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT BelPosIdELBELOR" + where)));
                    Assert.Equal(menge, Convert.ToDecimal(MdeDatabase.Scalar(man, "SELECT MengeVerarbeitet" + where)));
                }
            }
        }

        // MDE-01 (rule): reading without a machine takes the header's machine for the positions, pictures and carriers;
        // a document without a workstation reads as "<alle>"; the target document is found by the captured one.
        [Fact]
        public void Get_WithoutMachine_UsesHeaderMachine()
        {
            using (var man = MdeDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection;
                var beleg = MdeBelegeData.Get(conn, null, 1, 7, null, Wareneingang, TableMode.Standard);
                Assert.Equal("MDE01", beleg.MachineID);
                Assert.Equal(2, beleg.Positionen.Count);
                Assert.Single(beleg.Bilder);
                Assert.Single(beleg.Ladungstraeger);
                Assert.Equal("AP1", beleg.Arbeitsplatz);
                var soll = MdeBelegeData.GetSollBeleg(conn, null, beleg, TableMode.Standard);
                Assert.Equal(2612170001L, soll.MdeBelID);
                Assert.Equal("<alle>", soll.Arbeitsplatz);
            }
        }

        // MDE-02: configuration: the document types with their target flag and default ERP code, the user of group
        // LAGER, the device as the server registered it.
        [Fact]
        public void Configuration_ReadsTypesUsersDevices()
        {
            using (var man = MdeDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection;
                var arten = MdeBelegartData.Get(conn, null, false);
                Assert.True(arten["WES"].IstSollBeleg);
                Assert.False(arten["WE"].IstSollBeleg);
                Assert.Equal("ELS", arten["WE"].StandardBelegartKennzeichen);
                var user = MdeUserData.Get(conn, null, "mde1", false);
                Assert.Equal("LAGER", user.Gruppe);
                Assert.Equal("3.0.0", MdeDeviceData.GetDevice<MdeDevice>(conn, "MDE01").AppVersion);
            }
        }

        // MDE-03: inventory count places of a count list that no longer exists in the ERP are removed (list 9),
        // those of an existing list stay.
        [Fact]
        public void Inventur_DeleteNotExisting_RemovesPlacesOfGoneCountLists()
        {
            using (var man = MdeDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection;
                MdeDatabase.Scalar(man, "INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste) VALUES (1, 3, 2026, 11, 'Inventur Halle 1')");
                MdeInventurData.DeleteNotExistingInventur(conn, null, 1);
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM abaMdeIVLagerplaetze WHERE ZaehllisteID = 9")));
                Assert.Equal(1L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM abaMdeIVLagerplaetze WHERE ZaehllisteID = 3")));
            }
        }
    }
}
