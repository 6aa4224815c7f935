/*
 * Exports the Transporteinheit entries listed in "Transporteinheiten" to the file named by
 * "Dateiname" through a TransporteinheitManager. The raw list is cleaned into distinct sorted
 * names first; entries in the manager's Erros collection cancel the macro with their summary, and
 * only a run without them stores ExportId as "_Protokollnummer".
 */
using System;
using System.Linq;
using belnetor.RENROZO;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosTransporteinheiten
{
    public class TransporteinheitExport : MacroProcessBase
    {
        protected override string Name
        {
            get { return @"TransporteinheitExport"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                string[] units = ParseTransporteinheiten( parameters.TryGetItem( "Transporteinheiten" ).Value );
                string dest = parameters.TryGetItem("Dateiname").Value.FormatUnQuoted();
                var item = new TransporteinheitManager( Mandant, units.ToArray() );
                item.Export( dest );

                if( item.Erros.Any() )
                {
                    cancel = true;
                    cancelMessage = item.Erros.GetDescriptionSummary();
                }
                if( !cancel )
                    parameters.SetParameter( "_Protokollnummer", item.ExportId );

                return parameters;
            }
            catch( Exception ex )
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Splits on semicolons, drops empty entries, unquotes each piece, removes duplicates and
        /// sorts with the default string ordering, e.g. "B;A;;B" becomes ["A","B"].
        /// </summary>
        static string[] ParseTransporteinheiten(string transporteinheitenRaw)
        {
            // A null from FormatUnQuoted becomes an empty string, which yields an empty array.
            string raw = transporteinheitenRaw.FormatUnQuoted() ?? string.Empty;

            return raw
                .Split( new[] { ';' }, StringSplitOptions.RemoveEmptyEntries )
                .Select( s => ConversionHelper.ToString( s.FormatUnQuoted() ) )
                .Distinct()
                .OrderBy( m => m )
                .ToArray();
        }

        protected override void Prepare()
        {
        }
    }
}
