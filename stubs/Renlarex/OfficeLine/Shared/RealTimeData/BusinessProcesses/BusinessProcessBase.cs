// Stand-in for the Renlarex host: base of a RealTimeData business process (Renlarex.OfficeLine.Shared.RealTimeData.
// BusinessProcesses). The host runs it as: Prepare, GetData on the source rows, GetTotalLine, ValidateResult; an
// exception of a step becomes the result's error. The host runner (stubs/RenlarexHost) lists the derived processes.
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses
{
    public abstract class BusinessProcessBase
    {
        protected Mandant Mandant { get; private set; }
        protected RealTimeDataContext Context { get; private set; }
        protected NamedParameters CustomParameters { get; private set; } = new NamedParameters();
        protected virtual string Name => GetType().Name;

        protected virtual void Prepare() { }
        protected virtual RowSet GetData(RowSet rows) => rows;
        protected virtual Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData) => null;
        protected virtual void ValidateResult(BusinessProcessResult result) { }

        public string ProcessName => Name;

        /// <summary>The host's start of the process.</summary>
        public BusinessProcessResult Run(Mandant mandant, NamedParameters customParameters, RowSet rows)
        {
            Mandant = mandant;
            Context = new RealTimeDataContext(mandant);
            CustomParameters = customParameters ?? new NamedParameters();
            rows = rows ?? new RowSet();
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
