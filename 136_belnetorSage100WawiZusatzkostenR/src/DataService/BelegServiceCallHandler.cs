/*
 * Handles context menu service calls for document positions by passing the first selected,
 * non-deleted position to the matching preparation helper. HandleBelegPositionServiceCall filters
 * the positions by their bag flags, and the call name then picks the charge helper or the PPS
 * helper. The two names equal the constants in AppDesignerConstants. Any exception is logged and
 * rethrown to the caller.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Linq;
using System.Collections.Generic;
using belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.Helper;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.DataService
{
    public static class BelegServiceCallHandler
    {      

        public static void HandleBelegPositionServiceCall(Mandant man, Beleg beleg, string serviceCall)
        {
            try
            {
                // A position qualifies only if IsSelected exists and is true, and IsDeleted is
                // absent or false. A position without an IsSelected entry is never taken.
                IList<BelegPosition> belegöositionlist =
                    beleg.Positionen.Where(
                        p => p.Bag.ExistParameter("IsSelected") && Renlarex.Core.Tools.ConversionHelper.ToBoolean(p.Bag.ShortValues["IsSelected"]) && (!p.Bag.ExistParameter("IsDeleted") || p.Bag.ExistParameter("IsDeleted") && !Renlarex.Core.Tools.ConversionHelper.ToBoolean(p.Bag.ShortValues["IsDeleted"]))).
                        ToList();

                // Call names matching neither case do nothing.
                switch (serviceCall)
                {
                    case "BelnetorZusatzkostenBelegzuordnungChargenPrepareBelegPositionErfassungSitzung":

                        // With no qualifying position there is nothing to prepare; with several,
                        // only the first is used.
                        if (!belegöositionlist.Any())
                            return;

                        var belegöosition1 = belegöositionlist.FirstOrDefault();
                        Zusatzkosten.Helper.BelegZuordnung.BelegZuordnungChargeHelper.PrepareBelegPositionErfassungSitzung(man, belegöosition1);
                        break;
                    case "BelnetorZusatzkostenBelegzuordnungPpsPrepareBelegPositionErfassungSitzung":
                        if (!belegöositionlist.Any())
                            return;

                        var belegöosition = belegöositionlist.FirstOrDefault();
                        Zusatzkosten.Helper.BelegZuordnung.BelegZuordnungPpsHelper.PrepareBelegPositionErfassungSitzung(man, belegöosition);
                        break;
                }
            }
            #region Exceptionhandling

            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            #endregion
        }       
    }
}
