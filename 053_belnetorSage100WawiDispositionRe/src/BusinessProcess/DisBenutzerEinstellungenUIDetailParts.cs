/*
 * Lists the detail parts of one package part, chosen by the MasterElementName service parameter,
 * as rows for display. GetData asks the metadata provider for all Package parts under a filter
 * that is always true and keeps those whose name matches. For each detail reference it loads the
 * part as a list or form view and adds one row with its title, keys and the owning package's key.
 * Prepare and ValidateResult do nothing.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Expressions;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared.Controller.Types.UserDefinedField;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.RealTimeData.Common.Expressions;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.RealTimeData.Core.Provider;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess
{
    public class DisBenutzerEinstellungenUIDetailParts : BusinessProcessBase
    {

        #region Properties

        protected override string Name
        {
            get { return "DisBenutzerEinstellungenUIDetailParts"; }
        }


       
        #endregion Properties

        #region Methods


        protected override RowSet GetData(RowSet rows)
        {
            IMetadataProvider metaProvider = Providers.CreateMetadataProvider(Context);
            // An AND over the single condition 1 = 1, which holds for every row, so GetParts is
            // limited by part type only.
            var allMandanten = new LogicalAndExpression(
                new[] { new EqualsExpression(new LiteralExpression(1), new LiteralExpression(1)) }
            );

            string masterPartName = string.Empty;
            // When the key is absent, TryGetValue sets masterPartName to null and the filter below
            // compares part names against that value.
            bool result = ServiceParameters.TryGetValue("MasterElementName", out masterPartName);
            IEnumerable<Part> parts = metaProvider.GetParts(true, Renlarex.Shared.RealTimeData.Common.Enumerations.PartType.Package, allMandanten, Context).Where(p => p.Name == masterPartName);
            foreach (var part in parts)
            {
                // The cast expects every matched Package part to be a MasterDetailPart; any other
                // type throws InvalidCastException.
                var package = (MasterDetailPart)part;
                foreach (var detailPartReference in package.DetailParts)
                {
                    // The type comes from the reference name alone: a name containing "lst"
                    // (case-sensitive) loads as List, any other as FormView.
                    var pt = detailPartReference.Name.Contains("lst") ? PartType.List : PartType.FormView;
                    var subPart = metaProvider.GetPart(detailPartReference.FullName, pt, Context);
                    var row = new Row();

                    row.Fill("Title", subPart.Title);
                    row.Fill("KeyValue", subPart.KeyValue);
                    row.Fill("PartnerID", subPart.PartnerId);
                    row.Fill("PackageID", subPart.PackageId);
                    // Every row from one package carries the same MasterElement value, the
                    // package's own KeyValue.
                    row.Fill("MasterElement", package.KeyValue);
                    rows.Add(row);
                }
            }
            return rows;
        }

        protected override void Prepare()
        {
        }

        protected override void ValidateResult(BusinessProcessResult result)
        {
        }

        #endregion Methods
    }
}
