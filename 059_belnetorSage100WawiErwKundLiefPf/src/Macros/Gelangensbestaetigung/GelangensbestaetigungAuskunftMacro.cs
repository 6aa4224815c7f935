/*
 * Sets or clears the Rueckerhalt state of documents through
 * GelangensbestaetigungData.SetBelegRueckerhalt, using _Delete as the flag. _Method selects where
 * the document IDs come from: the RechnungBelId of every position of one loaded
 * Gelangensbestaetigung, or an explicit ';'-separated list. An unrecognised _Method changes
 * nothing and still reports success. Any exception becomes a cancel carrying the exception
 * message.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Data;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities;
using System.Collections.Generic;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.Macros.Gelangensbestaetigung
{
    public class GelangensbestaetigungAuskunftMacro : MacroProcessBase
    {
        protected override string Name
        {
            get { return "GelangensbestaetigungAuskunftMacro"; }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // _Delete is read before the switch, so it applies to both methods.
                var method = ConversionHelper.ToString(parameters.TryGetItem("_Method").Value);
                var delete = ConversionHelper.ToBoolean(parameters.TryGetItem("_Delete").Value);
                switch (method)
                {
                    case "GelangensbestaetigungRueckerhalt":
                        var id = ConversionHelper.ToInt32(parameters.TryGetItem("_Id").Value);
                        HandleGelangensbestaetigungRueckerhaltSetDelete(this.Mandant, id, delete);
                        break;
                    case "GelangensbestaetigungBelegRueckerhalt":
                        var belIds = ConversionHelper.ToString(parameters.TryGetItem("_BelIds").Value);
                        HandleGelangensbestaetigungBelegRueckerhaltSetDelete(this.Mandant, belIds, delete);
                        break;
                }
                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                // Exceptions are not rethrown. The caller sees only cancel = true and the message,
                // and the parameters come back unchanged.
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        private void HandleGelangensbestaetigungRueckerhaltSetDelete(Mandant mandant, int id, bool delete)
        {
            var m = GelangensbestaetigungData.Load(mandant, id);
            // Makes one call per position, so a RechnungBelId shared by several positions is
            // updated several times.
            foreach (var p in m.Positionen)
            {
                GelangensbestaetigungData.SetBelegRueckerhalt(mandant, p.RechnungBelId, delete);
            }
        }

        private void HandleGelangensbestaetigungBelegRueckerhaltSetDelete(Mandant mandant, string belIds, bool delete)
        {
            var listBelId = new List<int>();
            // Empty segments are not removed here, so "5;;7" passes an empty string to ToInt32.
            belIds.Split(';').ForEach(p => listBelId.Add(p.ToInt32()));
            foreach (var id in listBelId)
            {
                GelangensbestaetigungData.SetBelegRueckerhalt(mandant, id, delete);
            }
        }

        protected override void Prepare()
        {
        }
    }
}
