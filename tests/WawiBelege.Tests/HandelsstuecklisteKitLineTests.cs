/*
 * Checks that a kit part's name, unit and price held on the order reach the kit form. The test
 * seeds extra kit-line data and runs the form step as a service call on the selected position. The
 * JSON that step writes into the position's properties is then handed unchanged to the data
 * service's open method. The result must be exactly one element row carrying the part's article
 * number, both names, base unit, unit price and price unit.
 */
using System;
using System.Linq;
using belnetor.Sage100.Wawi.Belegsteuerung.GARRITIX;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using RenlarexHost;
using Xunit;
using L = Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.GarritixListId;

namespace WawiBelege.Tests
{
    public class HandelsstuecklisteKitLineTests
    {
        // BST-03: the kit form shows a part as the document holds it: the form step (049 -> 048's manager) puts the kit
        // line's name, unit and prices into the JSON, and 115's data service opens the form with them.
        [Fact]
        public void KitForm_ShowsPartNameUnitAndPrices()
        {
            var file = WawiBelegeDatabase.NewFile("belegsteuerung.sql");
            // The extra kit-line rows are seeded into the file before the connection is opened, so
            // the order loaded below already carries the part's data.
            HostSession.Seed(file, new[] { WawiBelegeDatabase.Data("bst-03-kitline.sql") });
            using (var man = WawiBelegeDatabase.Open(file))
            {
                var auftrag = new Beleg(man, Erfassungsart.Verkauf);
                Assert.True(auftrag.Load(1));
                // Only a position marked with -1 gets the JSON; without the mark the lookup of the
                // key in the next step would fail.
                auftrag.Positionen[1].Bag.ShortValues["IsSelected"] = -1;
                Assert.True(new GarritixHandler().Entry(new Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall(man, L.Beleg_Service_Call, auftrag, "belnetorBelegPositionStuecklistePrepareForm")));
                var json = auftrag.Positionen[1].GARRITIXProperties.StringValues["abaErwBelegStrgHSLElementeJson"];

                var ds = new belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.DataService.HandelsstuecklistenDataService();
                ds.Initialize(man);
                var request = new DataServiceExecuteRequest { MethodName = "DataServiceExecuteHandelsstuecklistenOpen", Data = new DataContainer() };
                // The JSON from the form step goes in as the first key value, the parent article
                // A-100 as the second and 0 as the third.
                request.NamedParameters.Add(new NamedParameter("PrimaryKeyValue1", json));
                request.NamedParameters.Add(new NamedParameter("PrimaryKeyValue2", "A-100"));
                request.NamedParameters.Add(new NamedParameter("PrimaryKeyValue3", 0));
                DataContainer data = ds.Execute(request);
                // Single() fails the test if the open method returns no element or more than one.
                var teil = ((DataContainerSet)data.GetChild("Elemente")).Single();
                Assert.Equal(("K-1", "Karton 12er", "braun", "Stk"), ((string)teil["Artikelnummer"], (string)teil["Bezeichnung1"], (string)teil["Bezeichnung2"], (string)teil["MengeBasiseinheit"]));
                // Convert is used so the checks hold whatever numeric type the container stores.
                Assert.Equal(1.25m, Convert.ToDecimal(teil["Einzelpreis"]));
                Assert.Equal(1, Convert.ToInt32(teil["Preiseinheit"]));
            }
        }
    }
}
