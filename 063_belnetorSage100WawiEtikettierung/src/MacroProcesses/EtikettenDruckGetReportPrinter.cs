/*
 * Looks up the label configuration for the current Mandant from the _EtikettTyp, _EtikettMode and
 * _Benutzer parameters. It returns the report and printer of the first match through the _Bericht
 * and _Drucker parameters. Article labels narrow the lookup with _Artikelnummer, _AuspraegungID,
 * _Kto and the Mandant's Stammdaten flag; all other types use the shorter EtikettConfigData.Get
 * overload. Any exception becomes a cancel carrying its message.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Etikettierung.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.Wawi.Etikettierung.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    public class EtikettenDruckGetReportPrinter : MacroProcessBase
    {
        #region Protected overrides

        protected override string Name
        {
            get { return "EtikettenDruckGetReportPrinter"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // The flag is read on every call, but only the article branch passes it on to the
                // lookup.
                bool readStammdaten = MandantPropertyHelper.GetReadStammdaten(Mandant);

                EtikettTypen typ = (EtikettTypen)ConversionHelper.ToInt32(parameters.TryGetItem("_EtikettTyp").Value);
                EtikettModes mode = (EtikettModes)((short)ConversionHelper.ToInt32(parameters.TryGetItem("_EtikettMode").Value));
                string user = ConversionHelper.ToString(parameters.TryGetItem("_Benutzer").Value);

                List<EtikettConfig> etiketts = new List<EtikettConfig>();
                // Only EtikettTypen.Artikel adds the article-specific keys. Every other type is
                // resolved from connection, transaction, Mandant id, user, mode and type alone.
                if(typ == EtikettTypen.Artikel)
                {
                    string artikelnummer = ConversionHelper.ToString(parameters.TryGetItem("_Artikelnummer").Value);
                    int auspraegungId = ConversionHelper.ToInt32(parameters.TryGetItem("_AuspraegungID").Value);
                    string kto = ConversionHelper.ToString(parameters.TryGetItem("_Kto").Value);

                    etiketts = EtikettConfigData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, user, mode, typ, readStammdaten, artikelnummer , auspraegungId, kto).ToList();
                }
                else 
                {
                    etiketts = EtikettConfigData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, user, mode, typ).ToList(); 
                }

                // With no matching configuration the list is empty, FirstOrDefault yields null,
                // and both outputs are set to null rather than left unchanged. With several
                // matches only the first in list order counts.
                parameters.TryGetItem("_Bericht").Value = etiketts.FirstOrDefault()?.Report;
                parameters.TryGetItem("_Drucker").Value = etiketts.FirstOrDefault()?.Printer;

                // A successful lookup clears any cancel state the caller passed in.
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception exc)
            {
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }


        }

        protected override void Prepare()
        {
        }
        #endregion
    }
}
