/*
 * Decides from the article's user-defined fields which of the "_InputCharge", "_InputMhd" and
 * "_InputChargeExtern" flags to raise for the record in "_BelId", then calls
 * FaBelegHelper.GenerateMhd unless all three flags are "0". The article comes from
 * FertigungsAuftragProvider.Get for that id. Cancel is set both to skip the remaining work when
 * nothing is requested and, with a message, on any exception.
 */
using System;
using System.Linq;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosChargen
{
    public class InputChargeMhdInitialize : MacroProcessBase
    {
        protected override string Name
        {
            get { return "InputChargeMhdInitialize"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if(!parameters.Any( p => p.Name == "_BelId" ))
                    throw new ArgumentNullException( "_BelId" );
                var chargenMhd = parameters.TryGetItem( "_BelId" );

                var artikel = FertigungsAuftragProvider.Get(Mandant, chargenMhd.Value.FormatUnQuoted().ToInt32()).ArtikelItem(Mandant);
                // Each true field forces its flag to "1"; a false field leaves the value passed
                // in, so a caller's "1" survives.
                if(artikel.UserDefinedFields["USER_ChargennummerManuelleEingabe"].Value.ToBoolean())
                    parameters.FirstOrDefault( p => p.Name == "_InputCharge" ).Value = "1";
                if(artikel.UserDefinedFields["USER_MHDManuelleEingabe"].Value.ToBoolean())
                    parameters.FirstOrDefault( p => p.Name == "_InputMhd" ).Value = "1";
                if(artikel.UserDefinedFields["USER_IstExterneChargeNotwendig"].Value.ToBoolean())
                    parameters.FirstOrDefault( p => p.Name == "_InputChargeExtern" ).Value = "1";

                // Cancel here carries no message and means no input is needed because all three
                // flags equal "0". A flag parameter missing from the list makes FirstOrDefault
                // return null and the access throw, which the catch turns into a cancel with that
                // message.
                cancel = parameters.FirstOrDefault( p => p.Name == "_InputCharge" ).Value == "0" && parameters.FirstOrDefault( p => p.Name == "_InputMhd" ).Value == "0" && parameters.FirstOrDefault( p => p.Name == "_InputChargeExtern" ).Value == "0";
                if( cancel )
                    return parameters;

                var fa = new FaBelegHelper( Mandant, chargenMhd.Value.FormatUnQuoted().ToInt32() );
                fa.GenerateMhd();

                return parameters;
            }
            catch (Exception ex)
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
