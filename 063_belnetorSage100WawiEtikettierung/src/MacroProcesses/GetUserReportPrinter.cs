/*
 * Looks up the report and printer assigned to the signed-in user for a given label mode and writes
 * them back into the macro parameters. A parameterised SELECT on USysabaUser filters by the
 * current Mandant id, the _Username value and the _EtikettMode value. The matching row's
 * BerichtName and DruckerName are stored in _Bericht and _Drucker for later macro steps.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Text;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    // Makro-Ablauf: GetUserReportPrinter
    public class GetUserReportPrinter : MacroProcessBase
    {
        protected override string Name
        {
            get { return "GetUserReportPrinter"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var userName = ConversionHelper.ToString(parameters.TryGetItem("_Username").Value);
                var bearbeitungsart = ConversionHelper.ToInt32(parameters.TryGetItem("_EtikettMode").Value);

                // The interpolated string has no placeholders; all three filter values are bound
                // as typed parameters by the AppendInParameter calls below.
                var sqlCommand = "SELECT BerichtName, DruckerName FROM USysabaUser " +
                                 $"WHERE Mandant = @Mandant AND Username = @UserName AND Bearbeitungsart = @Bearbeitungsart";

                var selectCommand = ((GenericDevice)Mandant.MainDevice).GenericConnection.CreateSqlStringCommand(sqlCommand);
                selectCommand.AppendInParameter("Mandant", typeof(Int32), Mandant.Id);
                selectCommand.AppendInParameter("UserName", typeof(string), userName);
                selectCommand.AppendInParameter("Bearbeitungsart", typeof(Int32), bearbeitungsart);

                using (var reader = selectCommand.ExecuteReader())
                {
                    // When no row matches, the macro stops with cancel set, and _Bericht and
                    // _Drucker stay as they came in.
                    if (!reader.HasRows)
                    {
                        cancel = true;
                        cancelMessage = "Keinen Bericht und Drucker zum angemeldeten Benutzer gefunden";
                        return parameters;
                    }

                    // Each row overwrites the same two parameters, so when several rows match, the
                    // last one read is what remains.
                    while (reader.Read())
                    {
                        parameters.TryGetItem("_Bericht").Value = reader.GetString("BerichtName");
                        parameters.TryGetItem("_Drucker").Value = reader.GetString("DruckerName");
                    }
                }

                cancel = false;
                cancelMessage = String.Empty;

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare() { }
    }
}
