/*
 * Runs FaBelegHelper.GenerateChargeMhdValidate for the record in "_BelId" and cancels the macro
 * when it returns false, using the helper's error summary as the message.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

using belnetor.Sage100.Wawi.RENROZO.Chargen;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosPps
{
    public class GenerateChargeFaValidate : MacroProcessBase
    {
        protected override string Name
        {
            get { return "GenerateChargeFaValidate"; }
        }

        protected override NamedParameters Execute( NamedParameters parameters, ref bool cancel, ref string cancelMessage )
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // A missing "_BelId" throws ArgumentNullException, which the catch turns into a
                // cancel with its message.
                if(!parameters.Any( p => p.Name == "_BelId" ))
                    throw new ArgumentNullException( "_BelId" );
                var chargenMhd = parameters.TryGetItem( "_BelId" );

                // Defaults to true: the GedrucktKennzeichen is ignored unless the parameter is
                // present and converts to false.
                var ignoreGedrucktKennzeichen = !parameters.Any( p => p.Name == "_IgnoreGedrucktKennzeichen" ) || parameters.TryGetItem( "_IgnoreGedrucktKennzeichen" ).Value.ToBoolean();

                var fa = new FaBelegHelper( Mandant, chargenMhd.Value.FormatUnQuoted().ToInt32() );
                fa.SetIgnoreGedrucktKennzeichen( ignoreGedrucktKennzeichen );

                cancel = !fa.GenerateChargeMhdValidate();
                // Assigned even on success, so errors the helper collected are reported while
                // cancel stays false.
                cancelMessage = fa.Errors.GetDescriptionSummary();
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
