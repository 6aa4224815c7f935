/*
 * Generates an MHD value for the record whose id arrives in "_BelId" and stores it in
 * "_Verfallsdatum". A FaBelegHelper built from that id runs GenerateMhdBySollStarttermin when
 * "_ErstellDatumIsSollStarttermin" is true and GenerateMhd otherwise. Helper errors become
 * OfficeLineException 25020, and that or any other exception cancels the macro with its message.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

using belnetor.Sage100.Wawi.RENROZO.Chargen;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
    public class GenerateMHD : MacroProcessBase
    {
        protected override string Name
        {
            get { return "GenerateMHD"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // The id is required, so a missing "_BelId" cancels the macro with an
                // ArgumentNullException message before any helper work.
                if(!parameters.Any( p => p.Name == "_BelId" ))
                    throw new ArgumentNullException( "_BelId" );
                var chargenMhd = parameters.TryGetItem( "_BelId" );

                var sollStartTermin = parameters.TryGetItem( "_ErstellDatumIsSollStarttermin" ).Value.ToBoolean();

                if(!cancel)
                {
                    var fa = new FaBelegHelper( Mandant, chargenMhd.Value.FormatUnQuoted().ToInt32() );
                    var result = sollStartTermin ? fa.GenerateMhdBySollStarttermin() : fa.GenerateMhd();
                    if( fa.Errors.Any() )
                        throw new OfficeLineException( 25020, fa.Errors.GetDescriptionSummary() );
                    // A null result leaves "_Verfallsdatum" untouched, keeping whatever value the
                    // caller passed in.
                    if( result != null )
                        parameters.SetParameter( "_Verfallsdatum", result );
                }

                return parameters;
            }
            catch( Exception ex )
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
