using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.ArtikelAnalysen;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.Analysen;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.Charge;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Macros.KontoAnalysen;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataServices;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using Xunit;

namespace RenrozoChargen.Tests
{
    /// <summary>The jobs of the batch analyses macros (089) on the RENROZO company plus data\rnzc-089-seed.sql, run as the
    /// host runner's `macro` does.</summary>
    public class Chargen089JobTests
    {
        private static Mandant Open(string extraSql = null)
        {
            var file = RenrozoDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "rnzc-089-seed.sql") });
            var man = RenrozoDatabase.Open(file);
            if (extraSql != null) man.MainDevice.GenericConnection.CreateSqlStringCommand(extraSql).ExecuteNonQuery();
            return man;
        }

        private static NamedParameters Run(Mandant man, MacroProcessBase macro, out bool cancel, out string message, params string[] nameValue)
        {
            var prms = new NamedParameters();
            for (int i = 0; i < nameValue.Length; i += 2) prms.Add(new NamedParameter(nameValue[i], nameValue[i + 1]));
            return macro.Run(man, prms, out cancel, out message);
        }

        private static NamedParameters Einfuegen(Mandant man, string charge, string modus, out bool cancel, out string message, string konto = null) =>
            Run(man, new AnalysenMerkmaleEinfuegen(), out cancel, out message, "_Artikelnummer", "K-100", "_AuspraegungID", "0", "_Charge", charge, "_Modus", modus, "_Konto", konto);

        private static int Count(Mandant man, string charge, int merkmalId) =>
            man.Scalar<int>("SELECT COUNT(*) FROM dalnoViaAnalysen WHERE Mandant = 1 AND Artikelnummer = 'K-100' AND Charge = @Charge AND MerkmalID = @MerkmalID", new { Charge = charge, MerkmalID = merkmalId });

        // RNZ-25: the article's default characteristics go onto batch C1: article mode takes the nullable salt content only,
        // with target and tolerances; a second call adds nothing.
        [Fact]
        public void AnalysenMerkmaleEinfuegen_ArticleDefaults()
        {
            using (var man = Open())
            {
                var res = Einfuegen(man, "C1", "0", out var cancel, out var msg);
                Assert.False(cancel, msg);
                Assert.Equal("1", res.TryGetItem("_AnzahlKopiert").Value);
                Assert.Equal(1.8m, man.Scalar<decimal>("SELECT SollwertNum FROM dalnoViaAnalysen WHERE Charge = 'C1' AND MerkmalID = 3"));
                Assert.Equal(0, Count(man, "C1", 1));
                res = Einfuegen(man, "C1", "0", out cancel, out msg);
                Assert.Equal("0", res.TryGetItem("_AnzahlKopiert").Value);
            }
        }

        // RNZ-26: C2's salt content 2.3 lies outside 1.5-2.0: both checks report 1; C1 without analyses reports 0.
        [Fact]
        public void ValidateChargenAnalysenmerkmale_OutsideTolerance()
        {
            using (var man = Open())
            {
                foreach (MacroProcessBase check in new MacroProcessBase[] { new ValidateChargenAnalysenmerkmaleAusserToleranz(), new ValidateChargenAnalysenmerkmalePflichtwert() })
                {
                    var res = Run(man, check, out var cancel, out var msg, "_Artikelnummer", "K-100", "_AuspraegungID", "0", "_Charge", "C2");
                    Assert.False(cancel, msg);
                    Assert.Equal("1", res.TryGetItem("_CheckModus").Value);
                    res = Run(man, check, out cancel, out msg, "_Artikelnummer", "K-100", "_AuspraegungID", "0", "_Charge", "C1");
                    Assert.Equal("0", res.TryGetItem("_CheckModus").Value);
                }
            }
        }

        // A mandatory value (salt, PflichtwertInToleranz) inserted without a measured value fails the check until it is
        // measured inside the tolerance; the tolerance check alone does not count a missing value.
        [Fact]
        public void ValidatePflichtwert_MissingThenMeasured()
        {
            using (var man = Open())
            {
                Einfuegen(man, "C1", "0", out _, out _);
                NamedParameters Check(MacroProcessBase m) => Run(man, m, out _, out _, "_Artikelnummer", "K-100", "_AuspraegungID", "0", "_Charge", "C1");
                Assert.Equal("1", Check(new ValidateChargenAnalysenmerkmalePflichtwert()).TryGetItem("_CheckModus").Value);
                Assert.Equal("0", Check(new ValidateChargenAnalysenmerkmaleAusserToleranz()).TryGetItem("_CheckModus").Value);
                man.MainDevice.GenericConnection.CreateSqlStringCommand("UPDATE dalnoViaAnalysen SET IstwertNum = 1.7 WHERE Charge = 'C1' AND MerkmalID = 3").ExecuteNonQuery();
                Assert.Equal("0", Check(new ValidateChargenAnalysenmerkmalePflichtwert()).TryGetItem("_CheckModus").Value);
            }
        }

        // Account mode takes every active characteristic of the account (fat content, not nullable: booked with 0);
        // the batch mode is not supported and cancels; without _Modus nothing is copied.
        [Fact]
        public void AnalysenMerkmaleEinfuegen_AccountAndUnsupportedModes()
        {
            using (var man = Open())
            {
                var res = Einfuegen(man, "C1", "2", out var cancel, out var msg, "D10000");
                Assert.False(cancel, msg);
                Assert.Equal("1", res.TryGetItem("_AnzahlKopiert").Value);
                Assert.Equal(0m, man.Scalar<decimal>("SELECT IstwertNum FROM dalnoViaAnalysen WHERE Charge = 'C1' AND MerkmalID = 2"));
                Einfuegen(man, "C2", "1", out cancel, out msg);
                Assert.True(cancel);
                Assert.Contains("nicht unterstützt", msg);
                Einfuegen(man, "C2", null, out cancel, out msg);
                Assert.True(cancel);
                Assert.Contains("_Modus", msg);
            }
        }

        // An interval of 3 copies the characteristic on every third call only; the counter on the article row goes 1, 2, 0.
        [Fact]
        public void AnalysenMerkmaleEinfuegen_Interval()
        {
            using (var man = Open("UPDATE abaArtikelAnalysenMerkmale SET AnalyseIntervall = 3, AnalyseIntervallCounter = 0 WHERE Artikelnummer = 'K-100' AND MerkmalID = 3"))
            {
                var copied = new[] { "C1", "C1", "C1" };
                for (int i = 0; i < 3; i++)
                {
                    var res = Einfuegen(man, "C1", "0", out var cancel, out var msg);
                    Assert.False(cancel, msg);
                    copied[i] = res.TryGetItem("_AnzahlKopiert").Value + "/" + man.Scalar<int>("SELECT AnalyseIntervallCounter FROM abaArtikelAnalysenMerkmale WHERE Artikelnummer = 'K-100' AND MerkmalID = 3");
                }
                Assert.Equal(new[] { "0/1", "0/2", "1/0" }, copied);
            }
        }

        // A repetition (type NACH of the pH) is inserted again on each call, every call under a new repeat id, with the
        // sample's pallet and source.
        [Fact]
        public void InsertWiederholung_NewRepeatEachCall()
        {
            using (var man = Open())
            {
                for (int i = 0; i < 2; i++)
                {
                    var res = Run(man, new InsertWiederholung(), out var cancel, out var msg, "_Artikelnummer", "K-100", "_AuspraegungID", "0", "_Charge", "C1",
                        "_WiederholungsTyp", "NACH", "_ProbenPalette", "P1", "_ProbenQuelle", "Q7");
                    Assert.False(cancel, msg);
                    Assert.Equal("1", res.TryGetItem("_AnzahlNeu").Value);
                }
                Assert.Equal(2, man.Scalar<int>("SELECT COUNT(DISTINCT WiederholungsID) FROM dalnoViaAnalysen WHERE Charge = 'C1' AND MerkmalID = 1 AND WiederholungsTyp = 'NACH' AND ProbenPalette = 'P1'"));
            }
        }

        // C1 was made from raw milk M-10/M1, whose pH is inheritable: C1 takes over 6.6 naming its source; C2 (no goods
        // usage) gets nothing; a second run does not copy again.
        [Fact]
        public void AnalysenMerkmaleVererben_FromUsedBatches()
        {
            using (var man = Open())
            {
                foreach (var charge in new[] { "C1", "C2", "C1" })
                {
                    Run(man, new AnalysenMerkmaleVererben(), out var cancel, out var msg, "_Artikelnummer", "K-100", "_AuspraegungID", "0", "_Charge", charge);
                    Assert.False(cancel, msg);
                }
                Assert.Equal(6.6m, man.Scalar<decimal>("SELECT IstwertNum FROM dalnoViaAnalysen WHERE Charge = 'C1' AND MerkmalID = 1 AND UrsprungsAnalysenID = 900001"));
                Assert.Equal(1, Count(man, "C1", 1));
                Assert.Equal(0, Count(man, "C2", 1));
            }
        }

        // Article data of the characteristics: quick change gives M-10 and W-200 the salt content with the print flag;
        // copying K-100's characteristics to M-10 keeps M-10's own pH row; an account's settings go to another account.
        [Fact]
        public void ArticleAndAccountCopies()
        {
            using (var man = Open())
            {
                Run(man, new SchnellaenderungAnalyseArtikel(), out var cancel, out var msg, "Artikel", "M-10::ROHMILCH;W-200::W", "Merkmal", "3", "MitBelegdruck", "True", "MitMDE", "False");
                Assert.False(cancel, msg);
                Assert.Equal(2, man.Scalar<int>("SELECT COUNT(*) FROM abaArtikelAnalysenMerkmale WHERE MerkmalID = 3 AND Artikelnummer IN ('M-10', 'W-200') AND MitBelegdruck = -1 AND MDE = 0"));

                var res = Run(man, new CopyArtikelAnalysenMerkmaleArtikel(), out cancel, out msg, "pArtikelnummer", "K-100", "pAuspraegungID", "0", "pArtikelnummer_ZielVon", "M-10",
                    "pArtikelnummer_ZielBis", "M-10", "pUeberschreiben", "False", "pDeleteExisting", "False", "pModeCopyTo", "0", "_Execute", "True");
                Assert.False(cancel, msg);
                Assert.Equal(6.7m, man.Scalar<decimal>("SELECT SollwertNum FROM abaArtikelAnalysenMerkmale WHERE Artikelnummer = 'M-10' AND MerkmalID = 1"));
                Assert.Equal(45m, man.Scalar<decimal>("SELECT SollwertNum FROM abaArtikelAnalysenMerkmale WHERE Artikelnummer = 'M-10' AND MerkmalID = 2"));

                res = Run(man, new CopyAnalysenMerkmaleKto(), out cancel, out msg, "pKto_Quelle", "D10000", "pArtikelnummer_QuelleVon", "K-100", "pArtikelnummer_QuelleBis", "K-100",
                    "pKto", "D20000", "pUeberschreiben", "False");
                Assert.False(cancel, msg);
                Assert.Equal("1", res.TryGetItem("_AnzahlKopiert").Value);
                Assert.Equal(50m, man.Scalar<decimal>("SELECT ToleranzAbsolutMaxNum FROM abaArtikelAnalysenMerkmaleKto WHERE Kto = 'D20000' AND MerkmalID = 2"));
            }
        }

        // The input field of an account characteristic takes the characteristic's settings; an unknown one cancels.
        [Fact]
        public void ChangeAnalysenMerkmal_Settings()
        {
            using (var man = Open())
            {
                var res = Run(man, new ChangeAnalysenMerkmal(), out var cancel, out var msg, "MerkmalID", "3");
                Assert.False(cancel, msg);
                Assert.Equal("7", res.TryGetItem("_MerkmalType").Value);
                Assert.Equal("1", res.TryGetItem("_MerkmalNks").Value);
                Run(man, new ChangeAnalysenMerkmal(), out cancel, out msg, "MerkmalID", "99");
                Assert.True(cancel);
                Assert.Contains("99", msg);
            }
        }

        // The article's analysis screen (K-100): a yes/no characteristic with a group-code list (combo mode 2) shows its
        // tolerances in the yes/no list fields.
        [Fact]
        public void ArtikelAnalysenMerkmale_YesNoComboTolerances()
        {
            using (var man = Open("UPDATE abaAnalysenMerkmale SET Type = 4, ComboBoxMode = 2 WHERE MerkmalID = 1"))
            {
                var ds = new ArtikelAnalysenMerkmaleMainArtikelDataService();
                ds.Initialize(man);
                var dc = ds.GetItem(new DataActionRequest { Key = "K-100|0" }).Data;
                var row = ((DataContainerSet)dc.GetChild("Analysenmerkmale")).Single(r => Convert.ToInt32(r["MerkmalID"]) == 1);
                Assert.Equal(5.0m, Convert.ToDecimal(row["ToleranzAbsolutMinNumBool_Cbo2"]));
                Assert.Equal(5.4m, Convert.ToDecimal(row["ToleranzAbsolutMaxNumBool_Cbo2"]));
            }
        }

        // The rating grid of K-100's pH (floating point) keeps the numeric value and operator visible and hides the text and
        // date values.
        [Fact]
        public void ArtikelAnalysenMerkmale_RatingFieldsOfNumericCharacteristic()
        {
            using (var man = Open())
            {
                var bewertung = ArtikelAnalysenMerkmaleBewertungenData.Get(man, "K-100", 0, 1).Single();
                bewertung.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
                var item = new ArtikelAnalysenMerkmaleMainArtikelItem { Artikelnummer = "K-100" };
                item.SelectedMerkmalBewertungen.Add(bewertung);
                var dc = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(man, item);
                dc.SelectedMerkmalBewertungen = (DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer>)(DataContainerSet)dc.GetChild("SelectedMerkmalBewertungen");
                RepresentationHelperArtikelAnalysenMerkmale.SetRepresentationInformation(dc, item, true);
                var hidden = dc.SelectedMerkmalBewertungen.Single().GetRepresentationInformation().HiddenFields.Split(',', ';', '|');
                Assert.DoesNotContain("WertNum", hidden);
                Assert.DoesNotContain("Operator", hidden);
                Assert.Contains("WertText", hidden);
                Assert.Contains("WertDate", hidden);
            }
        }
    }
}
