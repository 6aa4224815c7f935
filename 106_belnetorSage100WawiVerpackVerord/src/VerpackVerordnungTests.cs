/*
 * Runs VerpackVerordnungHistorieManager once against the mandant stored by assembly
 * initialization, calling Prepare and then Execute, with a stopwatch around the run.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.VerpackVerordnung;
using belnetor.Shared.Data;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic;
using System.Diagnostics;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.Tests
{
    [TestClass]
    public class VerpackVerordnungTests
    {
        [TestMethod]
        public void VerpackVerordnungHistTest_DEBUG()
        {
            // The key must match the one TestBootstrap registers.
            Mandant man = (Mandant)TestBootstrap.TestCtx.Properties["TestMandant"];
            // Makes SQL Server read date strings as day-month-year for this session.
            man.MainDevice.GenericConnection.ExecuteNonQuery("SET DATEFORMAT dmy;");

            Stopwatch sw = Stopwatch.StartNew();

            VerpackVerordnungHistorieManager manager = new VerpackVerordnungHistorieManager(man, new Message());

            // Prepare comes before Execute.
            manager.Prepare();
            manager.Execute();

            sw.Stop();
        }

    }
}
