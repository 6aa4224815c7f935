/*
 * Fills a result row set from a JSON list of conditions passed as the custom parameter
 * pKonditionenJson. GetData passes the parameter through ErfassungsHelper.MaskiereText and
 * deserializes it into a KonditionList. It drops conditions whose KonditionTyp is
 * IstRabattStaffelSatzByMenge and adds one row per remaining condition, sorted by StaffelMenge and
 * then KonditionID. Prepare and ValidateResult add no steps of their own.
 */
namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.BusinessProcesses
{
    using Entities;
    using Helper;
    using Integration.Logging;
    using Renlarex.Core.Data;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Shared.RealTimeData.Core;

    using System.Linq;
    using Newtonsoft.Json;

    public class KonditionenAuskunftBusinessProcess
        : BusinessProcessBase
    {
        protected override string Name => "KonditionenAuskunftBusinessProcess";

        protected override RowSet GetData(RowSet rows)
        {
            TraceLog.LogVerbose(this.Name);
            var konditionenJson = ConversionHelper.ToString(this.CustomParameters.TryGetItem("pKonditionenJson").Value);
            konditionenJson = ErfassungsHelper.MaskiereText(konditionenJson, true);
            // A missing or empty parameter, checked after the MaskiereText call, returns the
            // incoming rows unchanged.
            if (string.IsNullOrEmpty(konditionenJson))
                return rows;
            var kondList = JsonConvert.DeserializeObject<KonditionList>(konditionenJson);
            // DeserializeObject yields null for the JSON literal null, which also leaves the rows
            // unchanged.
            if (kondList == null)
                return rows;

            // Example: entries with (StaffelMenge, KonditionID) of (10, 5), (0, 7) and (0, 3)
            // produce rows in the order 3, 7, 5.
            foreach (var kondition in kondList.Where(p => p.KonditionTyp != Constants.KonditionTyp.IstRabattStaffelSatzByMenge).OrderBy(p => p.StaffelMenge).ThenBy(p => p.KonditionID))
            {
                var childRow = new Row();
                // Each new row reuses the result's column set, so the names assigned below index
                // into those columns.
                childRow.Columns = rows.Columns;
                childRow["ID"] = kondition.KonditionID;
                childRow["Ebene"] = kondition.Ebene;
                childRow["ListeID"] = kondition.KonditionListeID;
                childRow["BezeichnungListe"] = kondition.BezeichnungListe;
                childRow["Gruppe"] = kondition.KonditionGruppe;
                childRow["BezeichnungGruppe"] = kondition.BezeichnungGruppe;
                childRow["Basis"] = kondition.Basis;
                childRow["KonditionSatz"] = kondition.KonditionSatz;
                childRow["Betrag"] = kondition.Betrag;
                childRow["DezimalstellenPreis"] = kondition.DezimalstellenPreis;
                childRow["DezimalstellenSatz"] = kondition.DezimalstellenSatz;
                childRow["Staffelmenge"] = kondition.StaffelMenge;
                // GueltigVon and GueltigBis are written only for valid dates; otherwise the cell
                // is left unset rather than given the raw value.
                if (DateTimeHelper.IsValidDate(kondition.GueltigVon))
                    childRow["GueltigVon"] = ConversionHelper.ToString(kondition.GueltigVon, false);
                if (DateTimeHelper.IsValidDate(kondition.GueltigBis))
                    childRow["GueltigBis"] = ConversionHelper.ToString(kondition.GueltigBis, false);
                rows.Add(childRow);
            }
            return rows;
        }

        protected override void Prepare()
        {
        }

        protected override void ValidateResult(BusinessProcessResult result)
        {
        }
    }
}
