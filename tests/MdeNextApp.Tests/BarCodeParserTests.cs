using belnetor.Mde.Next.Data;
using Xunit;

namespace MdeNextApp.Tests
{
    /// <summary>
    /// Scanner rules the capture screen rests on that the data library's tests leave out: the
    /// "article:variant" code the app builds itself (VENummer), the SSCC application identifier,
    /// and a weight behind a group-separated batch.
    /// </summary>
    public class BarCodeParserTests
    {
        [Fact]
        public void ArticleVariantCodeAndSsccIdentifier()
        {
            var article = BarCodeParser.Parse("4711:2", null);
            Assert.Equal("4711", article[BarCodeParser.Artikelnummer]);
            Assert.Equal("2", article["AuspraegungId"]);

            Assert.Equal("340123456789012345", BarCodeParser.Parse("00340123456789012345", null)[BarCodeParser.SSCC]);

            // plain text is no code: nothing parsed, the app takes it as typed
            Assert.Empty(BarCodeParser.Parse("4711", null));
        }

        [Fact]
        public void WeightAfterGroupSeparatedBatch()
        {
            // 3103 = net weight in kg with three decimals
            var weighed = BarCodeParser.Parse("010401234567890110LOT7\u001d3103001250", null);
            Assert.Equal("LOT7", weighed[BarCodeParser.Chargenummer]);
            Assert.Equal(1.25m, weighed.GetGewicht);
        }
    }
}
