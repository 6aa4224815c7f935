using System;
using Dapper;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.ErfassungKtoArtikel;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using Xunit;

namespace WawiStammdaten.Tests
{
    /// <summary>EKL-02, the checks of a customer-article rule on entry (059's macros): duplicates of an unlimited rule and the
    /// rights of a mode, read from the user's database roles.</summary>
    public class KontoArtikelPruefungenJobTests
    {
        private static NamedParameters Regel(string artikel, string modus) => new NamedParameters
        {
            new NamedParameter("_IsRecordInsert", "True"), new NamedParameter("ID", "0"), new NamedParameter("KtoArt", "D"), new NamedParameter("Kto", "D100"),
            new NamedParameter("Artikelnummer", artikel), new NamedParameter("AuspraegungID", "0"), new NamedParameter("Modus", modus),
            new NamedParameter("Unbefristet", "True"), new NamedParameter("Aktiv", "True")
        };

        // EKL-02: a second unlimited rule "A-100 not to D100" (mode 1) is warned about as a duplicate of the seeded one.
        [Fact]
        public void KontoArtikelCheckDuplicates_UnbefristeteRegelDoppelt()
        {
            using (var man = WawiStammdatenDatabase.Open(WawiStammdatenDatabase.NewFile("ekl.sql")))
            {
                var res = new KontoArtikelCheckDuplicates().Run(man, Regel("A-100", "1"), out var cancel, out var message);
                Assert.False(cancel, message);
                Assert.Equal("Datensatz für Artikel 'A-100', Kunde 'D100' bereits vorhanden", res.TryGetItem("_Warnungen").Value);
            }
        }

        // EKL-02: mode 3 needs rights: the user sa may enter its rules as a member of the database role KtoArtPflege, and is
        // refused once out of the role.
        [Fact]
        public void KontoArtikelCheckBerechtigungen_NachDatenbankrolle()
        {
            var file = WawiStammdatenDatabase.NewFile("ekl.sql");
            HostSession.Seed(file, new[] { WawiStammdatenDatabase.Data("ekl-02.sql") });
            using (var man = WawiStammdatenDatabase.Open(file))
            {
                new KontoArtikelCheckBerechtigungen().Run(man, Regel("A-200", "3"), out var cancel, out var message);
                Assert.False(cancel, message);
                man.MainDevice.RealConnection().Execute("DELETE FROM sys.database_role_members WHERE role_principal_id = 10", transaction: man.MainDevice.RealTransaction());
                new KontoArtikelCheckBerechtigungen().Run(man, Regel("A-200", "3"), out cancel, out message);
                Assert.True(cancel);
                Assert.Equal("Keine Berechtigung für 'Preispflege'", message);
            }
        }
    }
}
