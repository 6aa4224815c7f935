using belnetor.Sage100.Integration;
using belnetor.Shared.Data;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.Tests
{
    /// <summary>
    /// Testklasse für alle bestehenden Unit-Tests
    /// Alle Unit-Tests müssen in dieser Assembly sein
    /// Unit-Tests werden in Unit-Testklassen geschrieben
    /// </summary>
    [TestClass]
    public static class TestBootstrap
    {
        /// <summary>
        /// Enthält alle Testinhalte (Bspw. Verbindung zu den Testmandanten) 
        /// </summary>
        public static TestContext TestCtx { get; set; }

        /// <summary>
        /// Wird beim Starten der Unit-Tests ausgeführt
        /// </summary>
        /// <param name="testContext"></param>
        [AssemblyInitialize]
        public static void TestInitialize(TestContext testContext)
        {
            // Kept in a static property so test classes and the assembly cleanup can reach the
            // Mandant registered below.
            TestCtx = testContext; // Sets the global context

            // Dapper setup runs once, before any connection to the test company is opened.
            Bootstrap.BoostrapDapper();

            // define the mandant to be used for testing
            var dataConnection = new DataConnection
            {
                Server = "localhost",
                Database = "OLPrimavera",
                ManId = 1,
                OLDatabase = "OLPrimavera",
                User = "sa",
                Password = "<password>",
                OLUser = "sa",
                OLPassword = "<password>"
            };

            // create the mandant provider
            var provider = new MandantProvider();

            // register the mandant in the test context
            var mandant = (Mandant)(object)provider.GetMandant(dataConnection);
            // Properties.Add throws on a duplicate key, so these entries are written only here,
            // once per test run.
            testContext.Properties.Add("TestDataConnection", dataConnection);
            testContext.Properties.Add("TestMandant", mandant);

        }

        /// <summary>
        /// Wird beim Beenden der Unit-Tests ausgeführt
        /// </summary>
        [AssemblyCleanup]
        public static void TestCleanup()
        {
            // Cleanup takes the Mandant from the context; the null-conditional skips Dispose if
            // the stored value is null.
            var mandant = (Mandant)TestCtx.Properties["TestMandant"];
            mandant?.Dispose();
        }
    }
}
