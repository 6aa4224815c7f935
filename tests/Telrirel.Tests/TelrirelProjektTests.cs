using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace Telrirel.Tests
{
    public class TelrirelProjektTests
    {
        // CORE-20: a sales document of a project whose invoicing is closed (StatusRechnung 1) is not taken over into a
        // delivery note; once the project is open again the transform goes through.
        [Fact]
        public void TransformBeleg_GeschlossenesProjekt()
        {
            using (var man = TestHost.Open(TestHost.NewFile("telrirel-seed.sql", "core-20-projekt.sql")))
            {
                var ex = Assert.Throws<OfficeLineException>(() => belnetor.Sage100.Integration.Telrirel.Helper.BelegHelper.TransformBeleg(man, Erfassungsart.Verkauf, 1, "VVL", new ApplicationContext()));
                Assert.Contains("Schlussrechnung kann nicht übernommen werden", ex.Message);
                man.MainDevice.GenericConnection.ExecuteNonQuery("UPDATE ELBELORProjekte SET StatusRechnung = 0 WHERE Mandant = 1 AND Projektnummer = 'PRJ-7'");
                Assert.Equal(2, belnetor.Sage100.Integration.Telrirel.Helper.BelegHelper.TransformBeleg(man, Erfassungsart.Verkauf, 1, "VVL", new ApplicationContext()).Positionen.Count);
            }
        }
    }
}
