/*
 * Cancels with an OfficeLineException message when BuildEngineFactory.HasRVB() is true and
 * PalettenHelper.InventurPalettenExists reports entries for the given _ZaehllisteID and _Position.
 * Both parameters are optional: if either is absent, the parameters come back unchanged and
 * nothing is cancelled.
 */
using belnetor.Sage100.Integration.BuildEngine;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using System;
using System.Linq;


namespace belnetor.Sage100.Wawi.Mde.RENROZO.RealTimeData.Makros
{
    public class MdeInventurIstbestandValidate 
        : MacroProcessBase
    {
        protected override string Name
        {
            get { return "MdeInventurIstbestandValidate"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                if (!parameters.Any(p => p.Name == "_ZaehllisteID"))
                    return parameters;

                if (!parameters.Any(p => p.Name == "_Position"))
                    return parameters;

                int _ZaehllisteID = ConversionHelper.ToInt32(parameters.TryGetItem("_ZaehllisteID").Value);
                int _Position = ConversionHelper.ToInt32(parameters.TryGetItem("_Position").Value);

                // The && short-circuits, so the existence query runs only when HasRVB is true.
                // When HasRVB is false, the position passes whatever its values.
                if (BuildEngineFactory.HasRVB() && PalettenHelper.InventurPalettenExists(base.Mandant, _ZaehllisteID, _Position))
                {
                    // Thrown only to reach the catch below, which sets cancel and uses this text
                    // as cancelMessage.
                    throw new OfficeLineException(25020,
                      "Achtung! Es existieren Versandeinheiten. Position darf nicht geändert werden.");
                }


                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        /// <summary>
        /// Nothing to prepare, since every input is read from the parameters inside Execute.
        /// </summary>
        protected override void Prepare()
        {
        }
    }
}
