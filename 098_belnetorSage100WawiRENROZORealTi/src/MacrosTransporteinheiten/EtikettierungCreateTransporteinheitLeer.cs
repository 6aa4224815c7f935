/*
 * Creates a number of Transporteinheit records from one shared template and returns the created
 * values as a semicolon-separated "_Transporteinheiten" parameter. The count comes from
 * "_AnzahlTransporteinheiten", the target place from the "pLagerplatz" short name, and
 * "pKennzeichen" and "pFahrer" are copied onto the template.
 */
using System;
using belnetor.RENROZO;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData.MacrosTransporteinheiten
{
    public class EtikettierungCreateTransporteinheitLeer : MacroProcessBase
    {
        protected override string Name
        {
            get { return "EtikettierungCreateTransporteinheitLeer"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;
                // ToInt16 limits the requested count to the short range.
                var anzahl = parameters.TryGetItem("_AnzahlTransporteinheiten").Value.ToInt16();
                var transporteinheitItem = new TransporteinheitItem
                {
                    Mandant = Mandant.Id,
                    ZielLagerplatzID = LagerData.KurzbezeichnungToLagerplatz( Mandant, ConversionHelper.ToString( parameters.TryGetItem("pLagerplatz").Value )),
                    Kennzeichen = ConversionHelper.ToString( parameters.TryGetItem( "pKennzeichen" ).Value ),
                    Fahrer = ConversionHelper.ToString( parameters.TryGetItem( "pFahrer" ).Value ),
                };
                // Creation runs on the main device connection and its current transaction.
                System.Collections.Generic.List<string> result = TransporteinheitData.Create( Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), transporteinheitItem, anzahl );
                // Two created values "A" and "B" give "A;B", the same separator
                // TransporteinheitExport splits on.
                parameters.SetParameter("_Transporteinheiten", string.Join(";", result));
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
