// Stand-in for the Renlarex host: base of a RealTimeData business process (Renlarex.OfficeLine.Shared.RealTimeData.
// BusinessProcesses). The host runs it as: Prepare, GetData on the source rows, GetTotalLine, ValidateResult; an
// exception of a step becomes the result's error. The host runner (stubs/RenlarexHost) lists the derived processes.
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses
{
    public abstract class BusinessProcessBase
    {
        protected Mandant Mandant { get; private set; }
        protected RealTimeDataContext Context { get; private set; }
        protected NamedParameters CustomParameters { get; private set; } = new NamedParameters();
        protected virtual string Name => GetType().Name;
        /// <summary>The keys of the row the screen drilled down from (null when the process is not opened from one).</summary>
        protected DrilldownInformation Drilldown { get; private set; }
        /// <summary>The parameters of the query the process works on (the same named parameters as CustomParameters).</summary>
        protected NamedParameters Parameters => CustomParameters;
        /// <summary>The parameters of the calling service (e.g. MasterElementName of a package).</summary>
        protected System.Collections.Generic.Dictionary<string, string> ServiceParameters { get; private set; } = new System.Collections.Generic.Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>The columns of the rows the process returns.</summary>
        protected System.Collections.Generic.List<DataStructureField> RowStructure { get; private set; } = new System.Collections.Generic.List<DataStructureField>();

        protected virtual void Prepare() { }
        protected virtual RowSet GetData(RowSet rows) => rows;
        protected virtual Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData) => null;
        protected virtual void ValidateResult(BusinessProcessResult result) { }

        public string ProcessName => Name;

        /// <summary>The host's start of the process.</summary>
        public BusinessProcessResult Run(Mandant mandant, NamedParameters customParameters, RowSet rows)
            => Run(mandant, customParameters, rows, null, null);

        /// <summary>The host's start with the drill-down keys and the service parameters of the calling screen.</summary>
        public BusinessProcessResult Run(Mandant mandant, NamedParameters customParameters, RowSet rows, DrilldownInformation drilldown, System.Collections.Generic.IDictionary<string, string> serviceParameters)
        {
            Mandant = mandant;
            Drilldown = drilldown;
            if (serviceParameters != null) foreach (var kv in serviceParameters) ServiceParameters[kv.Key] = kv.Value;
            Context = new RealTimeDataContext(mandant);
            CustomParameters = customParameters ?? new NamedParameters();
            rows = rows ?? new RowSet();
            RowStructure = rows.Columns.ConvertAll(c => new DataStructureField { Name = c });
            var result = new BusinessProcessResult { Columns = rows.Columns };
            try
            {
                Prepare();
                var data = GetData(rows) ?? new RowSet();
                result.AddRange(data);
                if (data.Columns != null && data.Columns.Count > 0) result.Columns = data.Columns;
                result.TotalLine = GetTotalLine(rows, data, new RowSet { Columns = result.Columns });
                ValidateResult(result);
            }
            catch (Exception ex)
            {
                result.Error = new BusinessProcessException(ex.Message, ex);
                result.ErrorMessage = ex.Message;
            }
            return result;
        }
    }
}
