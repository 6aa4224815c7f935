// Stand-in for the Renlarex host: checks an entered value against an AppDesigner data class (search class)
// (Renlarex.Shared.RealTimeData.Common). The host keeps each class's query in its metadata; here it is the row of
// USysDataClasses of that name: SqlText reads @Value1 (and @Value2) and gives the key (first column) and the matchcode
// (second column, when there is one). No row of the class or no hit: ErrorMessage.
namespace Renlarex.Shared.RealTimeData.Common
{
    public class DataClassLogic
    {
        private string _name;
        private Renlarex.OfficeLine.Engine.Mandant _mandant;

        public void InitByAccessClient(string dataClassName, object accessClient, ApplicationContext appContext)
        {
            _name = dataClassName;
            _mandant = appContext?.Mandant;
        }

        public void Execute(DataClassExecuteIn input, DataClassExecuteOut output)
        {
            var conn = _mandant.MainDevice.GenericConnection;
            var def = conn.CreateSqlStringCommand("SELECT SqlText FROM USysDataClasses WHERE Name = @Name");
            def.AppendInParameter("Name", typeof(string), _name);
            var sql = def.ExecuteScalar() as string;
            if (string.IsNullOrEmpty(sql)) { output.ErrorMessage = "Datenklasse '" + _name + "' ist nicht definiert."; return; }
            var cmd = conn.CreateSqlStringCommand(sql);
            cmd.AppendInParameter("Mandant", typeof(short), _mandant.Id);
            cmd.AppendInParameter("Value1", typeof(string), input.InputValue1);
            cmd.AppendInParameter("Value2", typeof(string), input.InputValue2);
            using (var r = cmd.ExecuteReader())
            {
                if (!r.Read()) { output.ErrorMessage = "Der Wert '" + input.InputValue1 + "' ist ungültig."; return; }
                output.ReturnValue = Renlarex.Core.Tools.ConversionHelper.ToString(r.GetValue(0));
                if (r.FieldCount > 1) output.Matchcode = Renlarex.Core.Tools.ConversionHelper.ToString(r.GetValue(1));
            }
        }
    }
}
