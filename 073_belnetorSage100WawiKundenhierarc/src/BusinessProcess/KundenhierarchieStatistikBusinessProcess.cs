/*
 * Fills a KundenhierarchieRequestPropItem from the business process's custom parameters and hands
 * it to KundenhierarchieManager.PrepareKundenhierarchieStatistik for the current Mandant. The
 * outcome is reported by writing into the pConnId parameter, not through the rows. GetData returns
 * the incoming RowSet unchanged on every path. If any required parameter is absent, nothing is
 * prepared and pConnId keeps its incoming value. The total line is an empty Row, and Prepare and
 * ValidateResult do nothing.
 */
using System;
using System.Linq;

using Renlarex.Core.Tools;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;

using belnetor.Sage100.Wawi.Kundenhierarchie.Entities;
using belnetor.Sage100.Wawi.Kundenhierarchie.BusinessLogic;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.BusinessProcess
{
    public class KundenhierarchieStatistikBusinessProcess : BusinessProcessBase
    {
        protected override RowSet GetData(RowSet rows)
        {
            // Each required name must occur at least once. The first missing name ends the method
            // before the manager is created, so pConnId is not written.
            if (CustomParameters.Count(p => p.Name == "pConnId") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pArtikelnummerVon") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pArtikelnummerBis") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pArtikelgruppeVon") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pArtikelgruppeBis") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pKundeVon") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pKundeBis") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pKundengruppeVon") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pKundengruppeBis") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pDatumVon") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pDatumBis") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pMitVergleichsdatum") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pVergleichsdatumVon") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pVergleichsdatumBis") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pZentraleInt") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pZentrale") == 0) return rows;
            if (CustomParameters.Count(p => p.Name == "pKontor") == 0) return rows;

            KundenhierarchieRequestPropItem pReqData = new KundenhierarchieRequestPropItem();
            // TryGetItem is reached only after the checks above confirmed each of these names, so
            // its result is dereferenced directly.
            pReqData.ArtikelnummerVon = ConversionHelper.ToString(CustomParameters.TryGetItem("pArtikelnummerVon").Value);
            pReqData.ArtikelnummerBis = ConversionHelper.ToString(CustomParameters.TryGetItem("pArtikelnummerBis").Value);
            pReqData.ArtikelgruppeVon = ConversionHelper.ToString(CustomParameters.TryGetItem("pArtikelgruppeVon").Value);
            pReqData.ArtikelgruppeBis = ConversionHelper.ToString(CustomParameters.TryGetItem("pArtikelgruppeBis").Value);
            pReqData.KundeVon = ConversionHelper.ToString(CustomParameters.TryGetItem("pKundeVon").Value);
            pReqData.KundeBis = ConversionHelper.ToString(CustomParameters.TryGetItem("pKundeBis").Value);
            pReqData.KundengruppeVon = ConversionHelper.ToString(CustomParameters.TryGetItem("pKundengruppeVon").Value);
            pReqData.KundengruppeBis = ConversionHelper.ToString(CustomParameters.TryGetItem("pKundengruppeBis").Value);
            // Both date ranges and the comparison flag are converted through ConversionHelper into
            // DateTime and boolean fields. pMitVergleichsdatum lands in Vergleichsdatum, next to
            // VergleichsdatumVon and VergleichsdatumBis.
            pReqData.DatumVon = ConversionHelper.ToDateTime(CustomParameters.TryGetItem("pDatumVon").Value);
            pReqData.DatumBis = ConversionHelper.ToDateTime(CustomParameters.TryGetItem("pDatumBis").Value);
            pReqData.Vergleichsdatum = ConversionHelper.ToBoolean(CustomParameters.TryGetItem("pMitVergleichsdatum").Value);
            pReqData.VergleichsdatumVon = ConversionHelper.ToDateTime(CustomParameters.TryGetItem("pVergleichsdatumVon").Value);
            pReqData.VergleichsdatumBis = ConversionHelper.ToDateTime(CustomParameters.TryGetItem("pVergleichsdatumBis").Value);
            pReqData.IntZentrale = ConversionHelper.ToString(CustomParameters.TryGetItem("pZentraleInt").Value);
            pReqData.Zentrale = ConversionHelper.ToString(CustomParameters.TryGetItem("pZentrale").Value);
            pReqData.Kontor = ConversionHelper.ToString(CustomParameters.TryGetItem("pKontor").Value);
            // pKundenbereich is the one optional parameter and is not in the checks above. When it
            // is absent, null is passed to ConversionHelper.ToString instead of calling
            // TryGetItem.
            pReqData.Inlet = ConversionHelper.ToString(CustomParameters.Count(p => p.Name == "pKundenbereich") == 0 ? null : CustomParameters.TryGetItem("pKundenbereich").Value);


            KundenhierarchieManager xManager = new KundenhierarchieManager(Mandant);
            // On success, pConnId is set to the text of the Mandant's MultiUserServiceMain
            // connection id. On failure it becomes "0".
            if (xManager.PrepareKundenhierarchieStatistik(pReqData))
                CustomParameters.TryGetItem("pConnId").Value = (Mandant).MultiUserServiceMain.ConnectionId.ToString();
            else
                CustomParameters.TryGetItem("pConnId").Value = "0";

            // The rows are not altered here; the result is signalled only through pConnId.
            return rows;
        }

        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            // An empty Row serves as the total line, whatever the three row sets passed in
            // contain.
            return new Row();
        }

        protected override string Name
        {
            get { return "KundenhierarchieStatistikBusinessProcess"; }
        }

        /// <summary>
        /// Left empty; GetData reads all its input from CustomParameters itself.
        /// </summary>
        protected override void Prepare()
        {
        }

        /// <summary>
        /// No checks are run on the result.
        /// </summary>
        protected override void ValidateResult(BusinessProcessResult result)
        {
        }
    }
}
