using System;
using System.IO;
using Xunit;

namespace WawiStammdaten.Tests
{
    public class ErwPreisUebernehmenJobTests
    {
        /// <summary>The host runner's garritix command with 058's handler; its console output.</summary>
        private static string RunServiceCall(string serviceCall)
        {
            var old = Console.Out;
            var sw = new StringWriter();
            Console.SetOut(sw);
            try
            {
                Assert.Equal(0, WawiStammdatenDatabase.Run(WawiStammdatenDatabase.NewFile("ekl-07.sql"), new[] { "belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.GARRITIX.dll" },
                    "garritix", "BelegpositionProxyAfterServiceCallPosPreisneuberechnung", "BelID=1", "ServiceCall=" + serviceCall));
            }
            finally { Console.SetOut(old); }
            return sw.ToString();
        }

        // EKL-07: taking over the delivery date or the document date (service calls abaErwPreisLieferterminUebernehmen,
        // abaErwPreisBelegdatumUebernehmen) re-prices every article line of order confirmation 1 with the special prices and
        // discounts of D100: 36 x 0.42 less 3.5 % + 10 x 0.45 = 19.09 (rounded); another service call leaves the prices (23.00).
        [Theory]
        [InlineData("abaErwPreisLieferterminUebernehmen", "Zwischensumme=19.09")]
        [InlineData("abaErwPreisBelegdatumUebernehmen", "Zwischensumme=19.09")]
        [InlineData("abaAndererServiceCall", "Zwischensumme=23")]
        public void DatumUebernehmen_RepricesLines(string serviceCall, string total)
        {
            var output = RunServiceCall(serviceCall);
            Assert.Contains("GARRITIX BelegpositionProxyAfterServiceCallPosPreisneuberechnung: true", output);
            Assert.Contains(total + ",", output);
        }
    }
}
