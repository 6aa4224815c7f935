/*
 * Integration tests for the core library: startup handlers, period and working-day date functions,
 * the protocol table, holidays, semaphores, the session cache, logging, licences and generated
 * SQL. Most tests open a company session on a test database through CoreDatabase, act through the
 * library, and some then read the resulting rows back with Dapper on the session's MainDevice.
 * Tests that touch process-wide state (an environment variable, a registered handler, the static
 * ManJahr and the user configuration) set it themselves, and the first one restores its state in a
 * finally block so later tests start without it.
 */
using System;
using System.IO;
using System.Linq;
using belnetor.OfficeLine.Wawi.abaTools;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Feiertage.BusinessLogic;
using belnetor.Sage100.Integration.GARRITIX;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.Settings.OfficeLine.ConfigurationService;
using Xunit;

namespace Core.Tests
{
    public class CoreJobTests
    {
        // CORE-03: opening the company runs the GARRITIX handler (Dapper bootstrap, client name saved).
        [Fact]
        public void AfterOpenMandant_SavesClientName()
        {
            // The handler reads this variable while the company is opened, so the variable must be
            // set and the handler registered before CoreDatabase.Open; the value found for user sa
            // in USysSecurityUser proves the handler ran.
            Environment.SetEnvironmentVariable("CLIENTNAME", "TERMINAL07");
            GarritixDefinitionManager.Register(new GarritixHandler());
            try
            {
                using (var man = CoreDatabase.Open())
                    Assert.Equal("TERMINAL07", man.MainDevice.QueryFirstOrDefault<string>("select USER_LastClientName from USysSecurityUser where UserName = 'sa'"));
            }
            finally
            {
                // Clearing the registration and the variable keeps sessions opened by other tests
                // from running the handler or seeing this client name.
                GarritixDefinitionManager.Clear();
                Environment.SetEnvironmentVariable("CLIENTNAME", null);
            }
        }

        // CORE-06: period from ELBELORMandantenPerioden, application date and year from the user configuration.
        [Fact]
        public void DateFunctions_PeriodeAndConfig()
        {
            using (var man = CoreDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                // 15 March 2026 must map to the period code 2026003 held in
                // ELBELORMandantenPerioden for this company.
                Assert.Equal(2026003, DateFunctions.Date2Periode(conn, null, man.Id, new DateTime(2026, 3, 15)));
                // SetManJahr stores the year in the static DateFunctions.ManJahr, which later
                // calls in the same process can see.
                DateFunctions.SetManJahr(conn, null, man.Id, new DateTime(2026, 2, 1));
                Assert.Equal(2026, DateFunctions.ManJahr);
                // With ELBELORDateAuto set to "0", AppDate must return the configured ELBELORDate
                // of section Abf.
                ConfigurationAccess.CurrentUserConfig.SetValue("Abf", "ELBELORDateAuto", "0");
                ConfigurationAccess.CurrentUserConfig.SetValue("Abf", "ELBELORDate", "2026-02-01");
                Assert.Equal(new DateTime(2026, 2, 1), DateFunctions.AppDate);
                // the database function abaAddWorkingDays skips the weekend and the holiday of 24.12.
                Assert.Equal(new DateTime(2026, 12, 28), new DateTime(2026, 12, 22).AddWorkingDays(conn, null, man.Id, 3));
                // Trace of both checks: 22 Dec 2026 is a Tuesday, so +3 counts 23 Dec as 1, skips
                // 24 Dec, counts 25 Dec as 2, skips 26/27 Dec and lands on Monday 28 Dec; -2 from
                // 23 Dec counts 22 Dec and then 21 Dec.
                Assert.Equal(new DateTime(2026, 12, 21), new DateTime(2026, 12, 23).AddWorkingDays(conn, null, man.Id, -2));
                // The test data holds no period for 2030, so SetManJahr throws
                // InvalidOperationException instead of setting a year.
                var ex = Assert.Throws<InvalidOperationException>(() => DateFunctions.SetManJahr(conn, null, man.Id, new DateTime(2030, 1, 1)));
                Assert.StartsWith("No Periode for Date", ex.Message);
            }
        }

        // CORE-05: protocol rows get the connection id and the generated ID; Delete removes only the matching rows.
        [Fact]
        public void Protokoll_InsertAndDelete()
        {
            using (var man = CoreDatabase.Open())
            {
                var item = new ELBELORProtokollItem { ProtokollTyp = 7, Belegnummer = "4711", FehlerText = "gesperrt" };
                // Insert fills ConnID from the session's MultiUserServiceMain connection and
                // writes the generated key back into item.ID, which the query below uses.
                ELBELORProtokollData.Insert(man, item);
                ELBELORProtokollData.Insert(man, new ELBELORProtokollItem { ProtokollTyp = 8 });
                Assert.Equal(man.MultiUserServiceMain.ConnectionId, item.ConnID);
                Assert.Equal("gesperrt", man.MainDevice.QueryFirstOrDefault<string>("select FehlerText from tELBELORProtokoll where ID = @id", new { id = item.ID }));
                // Delete filters on both the connection id and ProtokollTyp, so the type 8 row of
                // the same connection survives.
                ELBELORProtokollData.Delete(man, item.ConnID, 7);
                Assert.Equal(new int?[] { 8 }, man.MainDevice.Query<int?>("select ProtokollTyp from tELBELORProtokoll").ToArray());
            }
        }

        // Working days for delivery dates: weekends, company holidays and a customer's own holidays.
        [Fact]
        public void FeiertagManager_ValidDatum()
        {
            using (var man = CoreDatabase.Open())
            {
                var fm = new FeiertagManager(man);
                // 26 Dec 2026 is a Saturday, so stepping forward (last argument 1) gives Monday 28
                // Dec; stepping back (-1) from Thursday 24 Dec gives Wednesday 23 Dec.
                Assert.Equal(new DateTime(2026, 12, 28), fm.GetValidDatum(new DateTime(2026, 12, 26), 2, 1));
                Assert.Equal(new DateTime(2026, 12, 23), fm.GetValidDatum(new DateTime(2026, 12, 24), 2, -1));
                // For 4711 and 31 Dec the result follows the boolean argument: true with it set,
                // false without.
                Assert.True(fm.ValidateFeiertag(new DateTime(2026, 12, 31), 4711, true));
                Assert.False(fm.ValidateFeiertag(new DateTime(2026, 12, 31), 4711, false));
            }
        }

        // CORE-08: a semaphore held by one company session excludes a second one until it is released.
        [Fact]
        public void Semaphore_ExcludesSecondHolder()
        {
            // Both sessions use the same database file, one as sa and one as hans, so the second
            // manager sees the semaphore held by the first.
            var file = CoreDatabase.NewFile();
            using (var man1 = CoreDatabase.Open(file))
            using (var man2 = CoreDatabase.Open(file, "hans"))
            using (var sm1 = new SemaphoreManager())
            using (var sm2 = new SemaphoreManager())
            {
                // The returned key is what DisposeSemaphore takes; the last assertion shows its
                // form, with the category and the id joined by a colon.
                var key = sm1.AquireSemaphore(man1, "Beleg", "4711");
                // The refusal names the holding user, sa from the first session, in LockUser.
                var ex = Assert.Throws<SemaphoreException>(() => sm2.AquireSemaphore(man2, "Beleg", "4711"));
                Assert.Equal("sa", ex.LockUser);
                Assert.Equal("Semaphoring failed!", ex.Message);
                // The second session can acquire the same key only after this release.
                sm1.DisposeSemaphore(key);
                Assert.Equal("Beleg:4711", sm2.AquireSemaphore(man2, "Beleg", "4711"));
            }
        }

        // CORE-02: a company session from a DataConnection, cached per connection and name.
        [Fact]
        public void MandantCache_GivesCachedMandant()
        {
            var file = CoreDatabase.NewFile();
            // Server and Database are the file's folder and base name, while OLDatabase is its
            // full path.
            var conn = new DataConnection
            {
                Server = Path.GetDirectoryName(file), Database = Path.GetFileNameWithoutExtension(file), ManId = 1,
                OLDatabase = file, OLUser = "sa", OLPassword = ""
            };
            var cache = new MandantCache();
            var man = (Mandant)cache.Get(conn, "Jobs", true);
            Assert.Equal(1, man.Id);
            // A second Get with the same connection and name must return the very same instance,
            // not a new session.
            Assert.Same(man, cache.Get(conn, "Jobs", true));
            Assert.Equal(new short[] { 1 }, new MandantProvider().MandantsDefined(conn));
            // Remove drops the entry and also disposes the session it held.
            cache.Remove(conn, "Jobs");
            Assert.True(man.IsDisposed);
            // For a connection that names only database x, Get returns null rather than throwing.
            Assert.Null(cache.Get(new DataConnection { Database = "x" }, "Jobs", true));
        }

        // CORE-04: without abaNLog.config NLog is routed into the host's logger.
        [Fact]
        public void Logging_NLogGoesToHostLogger()
        {
            // The bootstrap runs before the first NLog logger is used, so that NLog output is
            // routed into the host's lines.
            belnetor.Sage100.Integration.Logging.Bootstrap.BoostrapLogger();
            NLog.LogManager.GetLogger("CoreTest").Info("Lager L1 leer");
            TraceLog.LogError("Beleg {0} gesperrt", 4711);
            var lines = Renlarex.Core.Logging.LogManager.Lines;
            // NLog's Info level appears as Information in the host lines; TraceLog.LogError fills
            // the {0} placeholder and logs under a name containing Sage100.Integration.
            Assert.Contains(lines, l => l.Contains("Information") && l.EndsWith("Lager L1 leer"));
            Assert.Contains(lines, l => l.Contains("Sage100.Integration") && l.EndsWith("Beleg 4711 gesperrt"));
        }

        // CORE-01: LicValid answers true as written; the licence itself is refused without a valid licence.
        [Fact]
        public void Licence_RefusedWithoutValidLicence()
        {
            using (var man = CoreDatabase.Open())
            {
                // LicValid returns true here, even though GetLicense reports no full version for
                // the same arguments.
                Assert.True(Security.LicValid(man, 52, "Zusatzkosten", 1, false, false, true, new ApplicationStateInfo()));
                var errors = new ApplicationStateInfo();
                var lic = Security.GetLicense(man, 52, "Zusatzkosten", 1, false, false, true, errors);
                Assert.False(lic.bIstVollversion);
                Assert.Contains("keine Lizenz", errors.GetDescriptionSummary());

                // With a licence row whose key fails validation, bInit returns false and reports
                // the licence as invalid.
                man.MainDevice.Execute("insert into abaLizenzen (Mandant, SoftwareId, Lizenznehmer, Lizenzschluessel, GueltigBis, Version) values (0, 52, 'Muster GmbH', 'ABCD-1234', '2099-12-31', 9)");
                var licErrors = new LicErrorCollection();
                Assert.False(new abaLicense().bInit(man, 52, "Zusatzkosten", 9, 0, 1, 10, false, false, "", licErrors));
                Assert.Contains("ungültig", licErrors.sDescription());

                // After GueltigBis is moved into the past, the first reported error is the expiry.
                man.MainDevice.Execute("update abaLizenzen set GueltigBis = '2020-01-01'");
                licErrors = new LicErrorCollection();
                Assert.False(new abaLicense().bInit(man, 52, "Zusatzkosten", 9, 0, 1, 10, false, false, "", licErrors));
                Assert.Contains("abgelaufen", licErrors.oItem(0).sDescription);
            }
        }

        // CORE-13/14: generated save statement (IF NOT EXISTS … ELSE …) and a batch read with its user-defined field.
        [Fact]
        public void SqlBuilder_SaveAndChargeWithUserField()
        {
            using (var man = CoreDatabase.Open())
            {
                var conn = man.MainDevice.RealConnection();
                // The batch read returns the expiry date and lists the user-defined column
                // USER_IstFreigegeben among its fields.
                var charge = ChargeData.GetCharge(conn, null, 1, "A-100", 0, "CH-1");
                Assert.Equal(new DateTime(2027, 6, 30), charge.Verfallsdatum);
                Assert.True(charge.UserDefinedFields.Contains("USER_IstFreigegeben"));

                var eigen = new EigenschaftEigenschaftItem { Eigenschaft = 3902, Bezeichnung = "Lagerplatz" };
                var save = SqlBuilder.GetSqlSaveString(eigen, "abaEigenschaftenEigenschaften", "Eigenschaft = @Eigenschaft");
                // The same generated statement runs twice: the first run inserts the row, and the
                // second finds Eigenschaft 3902 and updates it, so exactly one row with the new
                // Bezeichnung remains.
                conn.Execute(save, eigen);
                eigen.Bezeichnung = "Platz";
                conn.Execute(save, eigen);
                Assert.Equal(new[] { "Platz" }, conn.Query<string>("select Bezeichnung from abaEigenschaftenEigenschaften where Eigenschaft = 3902").ToArray());
            }
        }
    }
}
