/*
 * Writes a client's storage-place, printer, report and scale settings, taken from named
 * parameters, as four property records keyed by Eigenschaft number and client name. The numbers
 * match the ones that GetClientEinstellungen and ClientEinstellungeAktualisieren read, so a value
 * saved here feeds those lookups for the same client. The parameters are returned unchanged.
 */
using System.Collections.Generic;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.MacroProcess
{
    class SaveClientEinstellungen : MacroProcessBase
    {
        public List<EigenschaftItem> EigenschaftItems = new List<EigenschaftItem>();

        protected override string Name
        {
            get { return "SaveClientEinstellungen"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            string clientname = ConversionHelper.ToString(parameters.TryGetItem("ClientName").Value);

            // All four records are built the same way and differ only in Eigenschaft, Wert and
            // Bezeichnung. Values are stored as given, so a blank parameter saves a blank setting
            // instead of being skipped.
            var lagerplatzEigen = new EigenschaftItem()
            {
                Eigenschaft = 3902,
                Bereich = clientname,
                Typ = 2,
                Datentyp = 0,
                Cache = false,
                Mandant = Mandant.Id,
                Wert = ConversionHelper.ToString(parameters.TryGetItem("Lagerplatz").Value),
                Bezeichnung = "Lagerplatz"
            };
            var druckerEigen = new EigenschaftItem()
            {
                Eigenschaft = 3901,
                Bereich = clientname,
                Typ = 2,
                Datentyp = 0,
                Cache = false,
                Mandant = Mandant.Id,
                Wert = ConversionHelper.ToString(parameters.TryGetItem("Drucker").Value),
                Bezeichnung = "Drucker"
            };
            var berichtEigen = new EigenschaftItem()
            {
                Eigenschaft = 3903,
                Bereich = clientname,
                Typ = 2,
                Datentyp = 0,
                Cache = false,
                Mandant = Mandant.Id,
                Wert = ConversionHelper.ToString(parameters.TryGetItem("Bericht").Value),
                Bezeichnung = "Bericht-VE"
            };
            var waageEigen = new EigenschaftItem()
            {
                Eigenschaft = 3904,
                Bereich = clientname,
                Typ = 2,
                Datentyp = 0,
                Cache = false,
                Mandant = Mandant.Id,
                Wert = ConversionHelper.ToString(parameters.TryGetItem("Waage").Value),
                Bezeichnung = "Waage"
            };
            // An empty client name skips all four saves silently, and the call still returns
            // normally with no cancel.
            if (clientname != "")
            {
                // The saves run one after another on the main device's current connection and
                // transaction, so they share whatever transaction the caller has open.
                EigenschaftData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), lagerplatzEigen);
                EigenschaftData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), druckerEigen);
                EigenschaftData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), berichtEigen);
                EigenschaftData.Save(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), waageEigen);
            }
            return parameters;
        }

        protected override void Prepare()
        {
        }
    }
}
