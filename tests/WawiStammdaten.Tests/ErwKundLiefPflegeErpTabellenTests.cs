using System;
using Dapper;
using RenlarexHost;
using Xunit;

namespace WawiStammdaten.Tests
{
    /// <summary>EKL jobs on the ERP's serial numbers of sales positions and the placeholders of text blocks.</summary>
    public class ErwKundLiefPflegeErpTabellenTests
    {
        private static string NewFile(string seed, string extra)
        {
            var file = WawiStammdatenDatabase.NewFile(seed);
            HostSession.Seed(file, new[] { WawiStammdatenDatabase.Data(extra) });
            return file;
        }

        // EKL-05: asked with serial numbers, the proof of arrival lists the invoice line's serials of an article that needs
        // proof of them.
        [Fact]
        public void Gelangensbestaetigung_MitSeriennummern()
        {
            var file = NewFile("ekl-05.sql", "ekl-05-seriennummern.sql");
            var rtd = new[] { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.dll" };
            Assert.Equal(0, WawiStammdatenDatabase.Run(file, rtd, "macro", "GelangensbestaetigungMacro", "_Id=0", "_Kunde=D100", "_DatumVon=2026-12-01",
                "_DatumBis=2026-12-31", "_MitChargen=true", "_MitSeriennummern=true", "_Modus=0"));
            using (var man = WawiStammdatenDatabase.Open(file))
                Assert.Equal("SN-4711,SN-4712", man.MainDevice.RealConnection.QuerySingle<string>("SELECT Seriennummern FROM abaGelangensbestaetigungPositionen"));
        }

        // EKL-01: a blocked article whose rule asks for a mail queues it with subject and text from the text blocks, their
        // placeholders replaced through the placeholder list of class 30042.
        [Fact]
        public void BelegVorDemSpeichern_MailMitPlatzhaltern()
        {
            var file = NewFile("ekl.sql", "ekl-01-mail.sql");
            WawiStammdatenDatabase.Run(file, new[] { "belnetor.Sage100.Integration.dll", "belnetor.Sage100.Wawi.ErwKundLiefPflege.GARRITIX.dll" }, "garritix", "BelegVorDemSpeichern", "BelID=1");
            using (var man = WawiStammdatenDatabase.Open(file))
            {
                var mail = man.MainDevice.RealConnection.QuerySingle("SELECT MailTo, MailSubject, MailBody FROM abaMailVersand");
                Assert.Equal("einkauf@example.org", (string)mail.MailTo);
                Assert.Equal("Sperre 1: A-100 für D100", (string)mail.MailSubject);
                Assert.Equal("Der Artikel A-100 (Schraube M8) ist für D100 gesperrt.", (string)mail.MailBody);
            }
        }
    }
}
