using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Macros.Charge;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataServices;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using Xunit;

namespace RenrozoChargen.Tests
{
    /// <summary>Batch jobs on the ERP tables of the stock-place batches, the expiry-date log, the variant values and the
    /// sales positions' stock places and parts lists; each on the company plus one seed of its own.</summary>
    public class ChargenErpTabellenTests
    {
        private static Mandant Open(string seed)
        {
            var file = RenrozoDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", seed) });
            return RenrozoDatabase.Open(file);
        }

        // RNZ-13 (deep load of a batch): the stock bookings of K-100/C1 with the batch quantity, and its references: the
        // sales order lists the direct line and the macro kit whose part carries the batch, the purchase delivery its line.
        [Fact]
        public void ChargeDeep_LagerbewegungenUndReferenzen()
        {
            using (var man = Open("rnzc-referenzen.sql"))
            {
                var bewegung = LagerbewegungenData.GetChargeLagerbewegungen(man, "K-100", 0, "C1").Single();
                Assert.Equal((9001, 20m, "A-01-01"), (bewegung.BuchungsID, bewegung.MengeCharge, bewegung.ZielLagerplatz));
                var vk = AbfBelegeData.GetChargeReferenzenEkVk(man, Erfassungsart.Auftrag, "K-100", 0, "C1").OrderBy(p => p.BelPosId).ToList();
                Assert.Equal(new[] { (73011, 4m), (73012, 2m) }, vk.Select(p => (p.BelPosId, p.MengeCharge)).ToArray());
                var ek = AbfBelegeData.GetChargeReferenzenEkVk(man, Erfassungsart.BestellungAuftragsbezogenNeu, "K-100", 0, "C1").Single();
                Assert.Equal((83011, 5m, "L-100"), (ek.BelPosId, ek.MengeCharge, ek.A0Empfaenger));
            }
        }

        // RNZ-20: the comment on an expiry-date change goes to the newest log entry of the batch, with the user; older
        // entries and other batches keep theirs.
        [Fact]
        public void ChargeVerfallsdatumAendern_KommentiertNeuestenEintrag()
        {
            using (var man = Open("rnzc-mhd-protokoll.sql"))
            {
                var prms = new NamedParameters();
                foreach (var (n, v) in new[] { ("_Artikelnummer", "K-100"), ("_AuspraegungID", "0"), ("_Charge", "C1"), ("_Kommentar", "MHD verlängert") })
                    prms.Add(new NamedParameter(n, v));
                new ChargeVerfallsdatumAendern().Run(man, prms, out var cancel, out var msg);
                Assert.False(cancel, msg);
                Assert.Equal("MHD verlängert|sa", man.Scalar<string>("select Kommentar || '|' || Bearbeiter from dalnoViaMHDProtokoll where AenderungsID = 2"));
                Assert.Equal("erste Änderung", man.Scalar<string>("select Kommentar from dalnoViaMHDProtokoll where AenderungsID = 1"));
                Assert.Null(man.Scalar<string>("select Kommentar from dalnoViaMHDProtokoll where AenderungsID = 3"));
            }
        }

        // RNZ-24: the analysis screens of a production-order material line and of a resource-list position show the
        // order's / list's article with the text of its variant.
        [Fact]
        public void AnalysenMerkmale_FaPositionUndRessourcenPosition()
        {
            using (var man = Open("rnzc-fa-variante.sql"))
            {
                var fa = new AnalysenMerkmaleMainFaBelegPositionDataService();
                fa.Initialize(man);
                var res = fa.GetItem(new DataActionRequest { Key = "5101|51011" });
                Assert.Equal("Rotschmiere, 500 g", res.Data["ArtikelAuspraegungText"]);
                Assert.Equal("M-10", res.Data["RessourceNummer"]);
                var rp = new AnalysenMerkmaleMainRessourcenPosDataService();
                rp.Initialize(man);
                res = rp.GetItem(new DataActionRequest { Key = "61011" });
                Assert.Equal("Rotschmiere, 500 g", res.Data["ArtikelAuspraegungText"]);
                Assert.Equal(61011, Convert.ToInt32(res.Data["BelPosID"]));
            }
        }
    }
}
