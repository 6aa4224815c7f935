// Stand-in for the Renlarex host: frame-contract helpers of the document engine (Renlarex.OfficeLine.Wawi.BelegEngine.RahmenvertragHelper):
// the contract type of an entry kind and the open base quantity of a contract (ELBELORRahmenvertrag: Rahmenmenge less
// MengeBasisAbgerufen, plus the quantity the position already held when it was loaded).
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public static class RahmenvertragHelper
    {
        public static string ErfassungsArtToTyp(Erfassungsart erfassungsart) => erfassungsart == Erfassungsart.Einkauf ? "EK" : "VK";

        public static decimal GetRAVOffeneMengeBasis2(Mandant man, int rahmenvertragHandle, Erfassungsart erfassungsart, decimal mengeBasisIsLoad,
            decimal mengeBasisLoad, ref bool alleOffenenMengenGleich, ref bool mehrereRahmenvertraegeVorhanden)
        {
            alleOffenenMengenGleich = true;
            mehrereRahmenvertraegeVorhanden = false;
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.CommandText = "SELECT Rahmenmenge - ISNULL(MengeBasisAbgerufen, 0) FROM ELBELORRahmenvertrag WHERE Mandant = @man AND ID = @id";
                var p = cmd.CreateParameter(); p.ParameterName = "@man"; p.Value = man.Id; cmd.Parameters.Add(p);
                p = cmd.CreateParameter(); p.ParameterName = "@id"; p.Value = rahmenvertragHandle; cmd.Parameters.Add(p);
                var v = cmd.ExecuteScalar();
                return (v == null || v is DBNull ? 0m : Convert.ToDecimal(v)) + mengeBasisLoad;
            }
        }
    }
}
