/*
 * Reads optional named parameters into an InventurEroeffnungConfig and hands it to an
 * InventurManager for the Mandant's Zaehlliste. Any parameter that is not passed gets a default.
 * The manager is built in Protocol table mode, then SetInventurMdeProperties and
 * AddMdeInventurData run in that order with the same config. Any exception becomes cancel = true
 * with its message, and the incoming parameters are returned unchanged either way.
 */
using System;
using System.Linq;

using belnetor.Sage100.Wawi.Mde.Inventur;
using belnetor.Sage100.Wawi.Mde;

using belnetor.Mde;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Lager.Inventur;
using InventurManager = belnetor.Sage100.Wawi.Mde.Inventur.InventurManager;

using Renlarex.Shared.RealTimeData.Common;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;



namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeInventurEroeffnungMdePropertySet : MacroProcessBase
    {
        protected override string Name
        { get { return "MdeInventurEroeffnungMdePropertySet"; } }



        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // cancel and cancelMessage are ref values from the caller, so they are reset
                // first; otherwise whatever the caller passed in would survive a successful run.
                cancel = false;
                cancelMessage = string.Empty;


                // Each field tests presence by exact Name with Any before TryGetItem is read. A
                // missing ZaehllisteID gives 0, and a missing Lager or Lagerplatz bound gives an
                // empty string. A missing Inventurmethode casts the int 0 to MdeInventurTyp?,
                // which is a non-null value. BehandlungNVE defaults to true: if it is absent,
                // !false is true and the item is never read; if it is present as false, false ||
                // false gives false.
                InventurEroeffnungConfig config = new InventurEroeffnungConfig
                {
                    ZaehllisteId = parameters.Any(p => p.Name == "ZaehllisteID")
                        ? ((DataContainerSet<NamedParameter>)parameters).TryGetItem("ZaehllisteID").Value.ToInt32()
                        : 0,
                    LagerVon = parameters.Any(p => p.Name == "LagerVon")
                        ? ((DataContainerSet<NamedParameter>)parameters).TryGetItem("LagerVon").Value.ToString()
                        : "",
                    LagerBis = parameters.Any(p => p.Name == "LagerBis")
                        ? ((DataContainerSet<NamedParameter>)parameters).TryGetItem("LagerBis").Value.ToString()
                        : "",
                    LagerplatzVon = parameters.Any(p => p.Name == "LagerplatzVon")
                        ? ((DataContainerSet<NamedParameter>)parameters).TryGetItem("LagerplatzVon").Value.ToString()
                        : "",
                    LagerplatzBis = parameters.Any(p => p.Name == "LagerplatzBis")
                        ? ((DataContainerSet<NamedParameter>)parameters).TryGetItem("LagerplatzBis").Value.ToString()
                        : "",
                    MdeInventurmethode = (MdeInventurTyp?)(parameters.Any(p => p.Name == "belnetorMdeInventurmethode")
                        ? ((DataContainerSet<NamedParameter>)parameters).TryGetItem("belnetorMdeInventurmethode").Value.ToInt32()
                        : 0),
                    MdeInventurBehandlungNVE = !parameters.Any(p => p.Name == "belnetorMdeInventurBehandlungNVE") 
                        || ((DataContainerSet<NamedParameter>)parameters).TryGetItem("belnetorMdeInventurBehandlungNVE").Value.ToBoolean()
                };

                // Without a ZaehllisteID parameter, the manager is bound to Zaehlliste id 0.
                InventurManager inventurManager = new InventurManager(Mandant, config.ZaehllisteId, InventurTableMode.Protocol);
                inventurManager.SetInventurMdeProperties(config);
                inventurManager.AddMdeInventurData(config);

                return parameters;
            }
            catch (Exception exc)
            {
                // Failures from parameter conversion or from the manager all end here, and the
                // config values are never written back into the parameters.
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }



        protected override void Prepare()
        {
        }
    }
}
