/*
 * Strips a trailing brace group from the "_Sonderregel" parameter and writes the result back under
 * the same name, cancelling the macro with the exception message on any failure.
 */
using System;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.Macros
{
    public class PlatzhalterRemoveSonderregel : MacroProcessBase
    {
        protected override string Name
        {
            get { return "PlatzhalterRemoveSonderregel"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                string message = ConversionHelper.ToString( parameters.TryGetItem( "_Sonderregel" ).Value );

                string s1 = "{";
                string s2 = "}";

                // Searches opening braces from the right; a group is removed only when the first
                // closing brace after it is the message's last character, e.g. "Regel {abc}" gives
                // ix 6 and ix2 10, and 10+1 equals the length 11, leaving "Regel ", while "a{b}c"
                // stays unchanged.
                int ix = message.LastIndexOf( s1 );
                while( ix != -1 )
                {
                    int ix2 = message.IndexOf( s2, ix );
                    if( ix2 != -1 && ix2+s2.Length == message.Length )
                    {
                        message = message.Remove( ix, ix2-ix+s2.Length );
                        break;
                    }
                    ix = ix > 0 ? message.LastIndexOf( s1, ix-1 ) : -1;
                }
                parameters.SetParameter( "_Sonderregel", message );
            }
            catch( Exception exc ) { TraceLog.LogException( exc ); cancelMessage = exc.Message; cancel = true; }
            return parameters;
        }

        protected override void Prepare()
        {
        }
    }
}
