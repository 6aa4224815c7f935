using System;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Xunit;

namespace Pps.Tests
{
    /// <summary>
    /// VERF-05/06 on order confirmation 1 of verf-seed.sql with data/verf-vorlauf-seed.sql: customer D100 without own delivery
    /// days (lead days from abaVerfuegbarkeitVorlauftage: 3) and with resource-list language EN (abaVerfuegbarkeitRessourcenKopfSprachen).
    /// </summary>
    public class VerfuegbarkeitVorlaufSpracheTests
    {
        private static readonly string[] Seeds = { "verf-seed.sql", "verf-128-seed.sql", "verf-vorlauf-seed.sql" };

        private static GarritixContextBelegProxyServiceCall ServiceCall(Mandant man, Beleg beleg, string name, string parameter3 = null)
        {
            beleg.Positionen[0].Bag.ShortValues["IsSelected"] = -1;
            var ctx = new GarritixContextBelegProxyServiceCall(man, GarritixDefinitionManager.GarritixListId.BelegProxyServiceCall, beleg, name);
            if (parameter3 != null)
                ctx.NamedParameters.Add(new Renlarex.Shared.RealTimeData.Common.NamedParameter("FunctionCallParameter3", parameter3));
            Assert.True(new belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.GARRITIX.GarritixHandler().Entry(ctx));
            return ctx;
        }

        // VERF-06: the fixed date Friday 2027-01-22 less the table's 3 lead days (working days) gives the delivery date
        // Tuesday 2027-01-19.
        [Fact]
        public void FixterminAendern_DeliveryDateFromLeadDaysTable()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seeds)))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                ServiceCall(man, beleg, "FixterminAendern", "Fixtermin:=2027-01-22");
                Assert.Equal(new DateTime(2027, 1, 19), beleg.Liefertermin);
            }
        }

        // VERF-06 by postcode: the document's delivery address in 80331 takes the 8* row's 2 lead days before the table's
        // 3 for every postcode: Friday 2027-02-12 gives Wednesday 2027-02-10.
        [Fact]
        public void FixterminAendern_LeadDaysOfTheDeliveryPostcode()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seeds)))
            {
                man.MainDevice.GenericConnection.ExecuteNonQuery("INSERT INTO abaVerfuegbarkeitVorlauftage (Mandant, Plz, Versand, Vorlauftage) VALUES (1, '8*', '*', 2)");
                man.MainDevice.GenericConnection.ExecuteNonQuery("UPDATE ELBELORVKBelege SET A1PLZ = '80331', A1Ort = 'Muenchen' WHERE Mandant = 1 AND BelID = 1");
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                ServiceCall(man, beleg, "FixterminAendern", "Fixtermin:=2027-02-12");
                Assert.Equal(new DateTime(2027, 2, 10), beleg.Liefertermin);
            }
        }

        // VERF-05: the dialog's check on line 1 takes the article's resource list of the customer's language (V-EN, not
        // the one for every language).
        [Fact]
        public void DialogVerfuegbarkeitValidate_VariantOfCustomerLanguage()
        {
            using (var man = TestHost.Open(TestHost.NewFile(Seeds)))
            {
                var beleg = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(beleg.Load(1));
                ServiceCall(man, beleg, "DialogVerfuegbarkeitValidate");
                Assert.Equal(-1, beleg.Positionen[0].GARRITIXProperties.ShortValues["BelnetorDialogVerfuegbarkeitValidate"]);
                Assert.Equal("V-EN", PpsData.GetPpsVariante(man, beleg.Positionen[0]));
            }
        }
    }
}
