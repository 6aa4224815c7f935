/*
 * Clears the error state of one MdeRueckmeldung record as a macro step. It checks that four named
 * parameters exist, then loads the record by id, machine and reference document and position. It
 * sets the status editor and status date and passes the record to ClearError. The load and
 * ClearError run on the main device's real connection and transaction. Any exception becomes
 * cancel set to true with the exception message, and the same parameters object is returned either
 * way.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;



namespace belnetor.Sage100.Wawi.Mde.RealTimeData.Makros
{
    public class MdeRueckmeldungClearFehler : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MdeRueckmeldungClearFehler"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // Only the names are checked here, so an item with empty or malformed text passes
                // and fails later during parsing, landing in the catch.
                if (!parameters.Any(p => p.Name == "_MdeRueckmeldungId"))
                    throw new ArgumentNullException("_MdeRueckmeldungId");
                if (!parameters.Any(p => p.Name == "_ReferenzBelId"))
                    throw new ArgumentNullException("_ReferenzBelId");
                if (!parameters.Any(p => p.Name == "_ReferenzBelPosId"))
                    throw new ArgumentNullException("_ReferenzBelPosId");
                if (!parameters.Any(p => p.Name == "_MachineId"))
                    throw new ArgumentNullException("_MachineId");

                // The record id goes through Int64.Parse, which throws on text that is not a
                // number.
                var mdeRueckmeldung = MdeRueckmeldungenData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id,
                        Int64.Parse(parameters.TryGetItem("_MdeRueckmeldungId").Value),
                        parameters.TryGetItem("_MachineId").Value,
                        ConversionHelper.ToInt32(parameters.TryGetItem("_ReferenzBelId").Value),
                        ConversionHelper.ToInt32(parameters.TryGetItem("_ReferenzBelPosId").Value),
                        TableMode.None);
                
                // The stamps are set on the loaded object before ClearError, so they travel with
                // the record it receives.
                mdeRueckmeldung.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                mdeRueckmeldung.StatusDatum = DateTime.Now;

                MdeRueckmeldungenData.ClearError(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), mdeRueckmeldung);

                return parameters;
            }
            catch (Exception ex)
            {
                // A failure is reported through cancel and cancelMessage instead of being thrown
                // to the caller.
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
