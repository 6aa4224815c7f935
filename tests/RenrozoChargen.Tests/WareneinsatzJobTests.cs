using System;
using System.IO;
using System.Linq;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Wareneinsatz;
using RenlarexHost;
using Xunit;

namespace RenrozoChargen.Tests
{
    /// <summary>The batch where-used trees (025's abaWareneinsatzFill* procedures through 086's WareneinsatzHelper).</summary>
    public class WareneinsatzJobTests
    {
        // RNZ-06: K-100/C1 was made from M-10 M1 and M2 (production feedback of order 5001) and went by hand into W-200/W1,
        // which went into P-300/P1: "In" lists the material batches, "Out" the batches made from it, level by level.
        [Fact]
        public void GetWareneinsatzContainer_InAndOutTrees()
        {
            var file = RenrozoDatabase.NewFile();
            HostSession.Seed(file, new[] { Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "rnz-wareneinsatz.sql") });
            using (var man = RenrozoDatabase.Open(file))
            {
                var container = WareneinsatzHelper.GetWareneinsatzContainer(man, "K-100", 0, "C1", 11, 12);
                Assert.NotNull(container);
                Assert.Equal(new[] { "M-10/M1", "M-10/M2" },
                    container.WareneinsatzIn.Select(w => w.WEArtikelnummer + "/" + w.WECharge).OrderBy(s => s).ToArray());
                Assert.Equal(new[] { "P-300/P1<W1", "W-200/W1<C1" },
                    container.WareneinsatzOut.Select(w => w.Artikelnummer + "/" + w.Charge + "<" + w.WECharge).OrderBy(s => s).ToArray());
            }
        }
    }
}
