using System;
using belnetor.Mde.Next.Data;
using Xunit;

namespace MdeNextApp.Tests
{
    /// <summary>The scanner rules every capture step rests on (GS1 labels, SSCC, article:variant).</summary>
    public class BarCodeParserTests
    {
        [Fact]
        public void Gs1LabelGivesArticleBatchExpiryAndWeight()
        {
            var label = BarCodeParser.Parse("0104012345678901172512311012345", null);
            Assert.Equal("04012345678901", label[BarCodeParser.GTIN]);
            Assert.Equal("12345", label[BarCodeParser.Chargenummer]);
            Assert.Equal(new DateTime(2025, 12, 31), label.ChargeMHD);

            // a variable-length batch ends at the group separator; 3103 = net kg with 3 decimals
            var weighed = BarCodeParser.Parse("010401234567890110LOT7\u001d3103001250", null);
            Assert.Equal("LOT7", weighed[BarCodeParser.Chargenummer]);
            Assert.Equal(1.25m, weighed.GetGewicht);
        }

        [Fact]
        public void PalletAndArticleCodes()
        {
            Assert.Equal("340123456789012345", BarCodeParser.Parse("00340123456789012345", null)[BarCodeParser.SSCC]);
            Assert.Equal("340123456789012345", BarCodeParser.Parse("340123456789012345", null)[BarCodeParser.SSCC]);

            var article = BarCodeParser.Parse("4711:2", null);
            Assert.Equal("4711", article[BarCodeParser.Artikelnummer]);
            Assert.Equal("2", article["AuspraegungId"]);

            // plain text is no label: nothing parsed, the app takes it as typed
            Assert.Empty(BarCodeParser.Parse("4711", null));
        }
    }
}
