/*
 * Prepares the customer-hierarchy statistic for one request by querying the aggregated rows and
 * replacing the current connection's stored rows with them. Any exception from either step is
 * logged and reported as false.
 */
using System;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Wawi.Kundenhierarchie.Data;
using belnetor.Sage100.Wawi.Kundenhierarchie.Entities;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.BusinessLogic
{
    public class KundenhierarchieManager
    {
        private Mandant _mandant;

        public KundenhierarchieManager()
        {
        }

        public KundenhierarchieManager(Mandant mandant)
        {
            _mandant = mandant;
        }

        public bool PrepareKundenhierarchieStatistik(KundenhierarchieRequestPropItem requestPropItem)
        {
            var success = false;
            try
            {
                // Get runs before Insert, so a failing query never reaches the delete and the
                // stored rows stay as they were.
                success = KundenhierarchieStatistikData.Insert(_mandant, KundenhierarchieStatistikData.Get(_mandant, requestPropItem));
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            return success;
        }
    }
}
