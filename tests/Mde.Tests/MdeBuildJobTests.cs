using System;
using System.IO;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Xunit;

namespace Mde.Tests
{
    /// <summary>The posting jobs of 074 (MDE-04…10) on data/mde-seed.sql: the goods receipt MDE01/7/2612180001 (type WE)
    /// is given to a builder as 076's VerarbeitungMdeBelegeJob does (Initialize, Prepare, Execute).</summary>
    public class MdeBuildJobTests
    {
        private const long Wareneingang = 2612180001;

        private static MdeBuildAbf Run(Mandant man)
        {
            var conn = man.MainDevice.RealConnection;
            var beleg = MdeBelegeData.Get(conn, null, 1, 7, "MDE01", Wareneingang, TableMode.Standard);
            var builder = new MdeBuildAbf();
            builder.Initialize(man, 2026, beleg, new ApplicationStateInfo(), true);
            builder.Prepare();
            builder.Execute();
            return builder;
        }

        // MDE-04: posting the goods receipt as purchase document stops at the licence of "mobile Datenerfassung" (the
        // licence library refuses): the error is the builder's, no ERP document is made, the MDE document stays open.
        [Fact]
        public void MdeBuildAbf_StopsAtLicence()
        {
            using (var man = MdeDatabase.Open())
            {
                var builder = Run(man);
                Assert.Contains("mobile Datenerfassung", builder.Errors.GetDescriptionSummary());
                Assert.Contains("keine Lizenz", builder.Errors.GetDescriptionSummary());
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM KHKEKBelege")));
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = " + Wareneingang)));
            }
        }

        // MDE-04 (rule): a document type marked istVerarbeitenNOP is only set processed, without licence, document or
        // transaction.
        [Fact]
        public void MdeBuild_NopType_OnlyMarksProcessed()
        {
            using (var man = MdeDatabase.Open())
            {
                MdeDatabase.Scalar(man, "UPDATE abaMdeBelegarten SET istVerarbeitenNOP = -1 WHERE Kennzeichen = 'WE'");
                var builder = Run(man);
                Assert.Equal(0, builder.Errors.NumberOfErrors);
                Assert.NotEqual(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT IstVerarbeitet FROM abaMdeBelege WHERE MdeBelID = " + Wareneingang)));
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM KHKEKBelege")));
            }
        }

        // MDE-07: a batch of time feedbacks is shared out over the operation lines of its production orders that the
        // scanned workplace names; a line without a workplace of its own takes its operation's default workplace.
        [Fact]
        public void RueckmeldungVerteiler_LineWithoutWorkplace_MatchedByOperationDefault()
        {
            using (var man = MdeDatabase.Open())
            {
                MdeDatabase.Scalar(man, "INSERT INTO ELBELORPpsFaBelege (Mandant, BelID, Fertigungmenge, Sollstarttermin, Aktiv) VALUES (1, 7301, 10, '2026-12-18', -1)");
                MdeDatabase.Scalar(man, "INSERT INTO ELBELORPpsFaBelegePositionen (Mandant, BelID, BelPosID, RessourceTyp, RessourceNummer, SollStueckzeit, Aktiv) VALUES (1, 7301, 1, 'AG', 'SAEGEN', 60, -1)");
                MdeDatabase.Scalar(man, "INSERT INTO ELBELORPpsArbeitsgaenge (Mandant, Arbeitsgangnummer, DefaultRessourceTyp, DefaultRessourceNummer) VALUES (1, 'SAEGEN', 1, 'AP-S1')");
                var zeile = Assert.Single(belnetor.Sage100.Wawi.Mde.BuildPpsData.GetMdeRueckmeldungVerteiler(man, new[] { 7301 }, new[] { "AP-S1" }));
                Assert.Equal(1, zeile.BelPosId);
                Assert.Equal("AP-S1", zeile.RessourceNummerAg);
            }
        }

        // MDE-13: the take-over of count list 3 is vetoed (garritix BeforeInventurUebernahme, 140) while an MDE count
        // document addressed to it is unprocessed; once it is processed the take-over goes ahead, and writing the list
        // to the history (WawiInventurHistorieAfterInsert, 500) drops the MDE count data of a list not counted permanently.
        [Fact]
        public void GarritixInventur_VetoWhileMdeCountOpen_HistoryDropsMdeData()
        {
            var db = MdeDatabase.NewFile();
            using (var man = MdeDatabase.Open(db))
            {
                MdeDatabase.Scalar(man, "INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstInventur, Aktiv, Anzeigeindex, Command) VALUES ('INV', 'Inventur', -1, -1, 3, '')");
                MdeDatabase.Scalar(man, "INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr) " +
                                        "VALUES ('MDE01', 1, 8, 2612180002, 'INV', '3', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, 2026)");
                MdeDatabase.Scalar(man, "INSERT INTO KHKIVBelegeHistorie (Mandant, Jahr, ZaehllisteID, Zaehlliste, Zaehldatum, IstVerbucht, USER_MDEInventurmethode, USER_OhneNVEBehandlung) VALUES (1, 2026, 3, 'Inventur Halle 1', '2026-12-31', -1, 0, 0)");
                MdeDatabase.Scalar(man, "INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste) VALUES (1, 3, 2026, 12, 'Inventur Halle 1')");
            }
            var veto = MdeDatabase.Run(db, "garritix", "BeforeInventurUebernahme", "ZaehlisteId=3");
            Assert.Contains("GARRITIX BeforeInventurUebernahme: false (cancel)", veto);
            Assert.Contains("unverarbeitete MDE-Belege", veto);

            using (var man = MdeDatabase.Open(db))
                MdeDatabase.Scalar(man, "UPDATE abaMdeBelege SET IstVerarbeitet = -1 WHERE MdeBelID = 2612180002");
            Assert.Contains("GARRITIX BeforeInventurUebernahme: true", MdeDatabase.Run(db, "garritix", "BeforeInventurUebernahme", "ZaehlisteId=3"));
            Assert.Contains("GARRITIX WawiInventurHistorieAfterInsert: true", MdeDatabase.Run(db, "garritix", "WawiInventurHistorieAfterInsert", "ZaehlisteId=3"));
            using (var man = MdeDatabase.Open(db))
                Assert.Equal(0L, Convert.ToInt64(MdeDatabase.Scalar(man, "SELECT COUNT(*) FROM abaMdeIVLagerplaetze WHERE ZaehllisteID = 3")));
        }
    
        // MDE-11: securing the capture users (garritix AfterOpenMandant, 393): a plain password is stored encrypted
        // once per company (flag in USysSetup); the second run leaves the users alone.
        [Fact]
        public void EncryptMdeUser_OncePerCompany()
        {
            // the deployment's own TripleDES key and IV (environment); any key will do for the test
            Environment.SetEnvironmentVariable("BELNETOR_TRIPLEDES_KEY", Convert.ToBase64String(new byte[24] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24 }));
            Environment.SetEnvironmentVariable("BELNETOR_TRIPLEDES_IV", Convert.ToBase64String(new byte[8] { 8, 7, 6, 5, 4, 3, 2, 1 }));
            var db = MdeDatabase.NewFile();
            using (var man = MdeDatabase.Open(db))
                MdeDatabase.Scalar(man, "UPDATE abaMdeUser SET Password = 'klartext' WHERE UserName = 'mde1'");
            Assert.Contains("GARRITIX AfterOpenMandant: true", MdeDatabase.Run(db, "garritix", "AfterOpenMandant"));
            string passwort;
            using (var man = MdeDatabase.Open(db))
            {
                passwort = (string)MdeDatabase.Scalar(man, "SELECT Passwort FROM abaMdeUser WHERE UserName = 'mde1'");
                Assert.NotEqual("klartext", passwort);
                Assert.Equal("klartext", belnetor.Shared.Encryption.TrippleDESCSP.DecryptText(passwort));
                Assert.Equal("1", MdeDatabase.Scalar(man, "SELECT Value FROM USysSetup WHERE Token = 'MDE' AND Property = 'PasswortEncryptionDone'"));
                MdeDatabase.Scalar(man, "UPDATE abaMdeUser SET Password = 'neu' WHERE UserName = 'mde1'");
            }
            MdeDatabase.Run(db, "garritix", "AfterOpenMandant");
            using (var man = MdeDatabase.Open(db))
                Assert.Equal(passwort, MdeDatabase.Scalar(man, "SELECT Passwort FROM abaMdeUser WHERE UserName = 'mde1'"));
        }
    
        // MDE-12: before a sales document is saved (garritix VKBelegSave, 63; a purchase document's is EKBelegSave, 15)
        // the carrier of its shipping method is stamped into USER_Spedition and saved; a carrier already set stays.
        [Fact]
        public void GarritixBelegBeforeSave_StampsCarrier()
        {
            var db = MdeDatabase.NewFile();
            using (var man = MdeDatabase.Open(db))
            {
                MdeDatabase.Scalar(man, "INSERT INTO abaVersandarten (Mandant, Versandart, Versender) VALUES (1, 'PAKET', 'DHL')");
                MdeDatabase.Scalar(man, "INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Versand) VALUES (1, 9101, 'VLS', 'PAKET'), (1, 9102, 'VLS', 'PAKET')");
                MdeDatabase.Scalar(man, "UPDATE ELBELORVKBelege SET USER_Spedition = 'UPS' WHERE BelID = 9102");
            }
            foreach (var (belId, spedition) in new[] { (9101, "DHL"), (9102, "UPS") })
            {
                Assert.Contains("GARRITIX VKBelegSave: true", MdeDatabase.Run(db, "garritix", "VKBelegSave", "BelID=" + belId));
                using (var man = MdeDatabase.Open(db))
                    Assert.Equal(spedition, MdeDatabase.Scalar(man, "SELECT USER_Spedition FROM ELBELORVKBelege WHERE BelID = " + belId));
            }
        }
    
        // MDE-20: the captured goods receipt is printed with the MDE document report on the purchase printer of its
        // workstation (AP1: EK-AP1, before the user's EK-Drucker), as the builders' protocol print does.
        [Fact]
        public void PrintMdeBeleg_PrintsOnUsersPurchasePrinter()
        {
            var dir = Path.Combine(Path.GetTempPath(), "mde-print-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", dir);
            try
            {
                using (var man = MdeDatabase.Open())
                {
                    var beleg = MdeBelegeData.Get(man.MainDevice.RealConnection, null, 1, 7, "MDE01", Wareneingang, TableMode.Standard);
                    Assert.True(belnetor.Sage100.Wawi.Mde.Print.BelegPrintFunctions.PrintMdeBeleg(man, beleg, null, false, false));
                    var printed = Directory.GetFiles(dir);
                    Assert.Single(printed);
                    var text = File.ReadAllText(printed[0]);
                    Assert.Contains("Printer: EK-AP1", text);
                    Assert.Contains("rptMdeBeleg.100000023.MDE", text);
                    Assert.Contains("rpMdeBelID = 2612180001", text);
                    Assert.Contains("rpSessionID = 7", text);
                    Assert.Contains("rpMachineID = MDE01", text);
                }
            }
            finally { Environment.SetEnvironmentVariable("BELNETOR_PRINT_DIR", null); }
        }
    }
}
