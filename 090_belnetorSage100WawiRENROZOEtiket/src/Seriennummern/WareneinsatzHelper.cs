using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.Seriennummern
{
    /// <summary>
    /// The serial-number counterpart of 086's Chargen.WareneinsatzHelper.RefreshWareneinsatzPps:
    /// the production orders queued in abaWareneinsatzPps (type PpsSeriennummer) get their serial
    /// goods usage rebuilt, 1000 orders at a time, each chunk marked processed after its rebuild.
    /// </summary>
    public static class WareneinsatzHelper
    {
        public static void RefreshWareneinsatzPps(Mandant mandant)
        {
            try
            {
                var conn = mandant.MainDevice.RealConnection();
                var trans = mandant.MainDevice.RealTransaction();
                var belIds = new HashSet<int>(WareneinsatzPpsData.GetUnverarbeitet(conn, trans, mandant.Id, WareneinsatzPpsType.PpsSeriennummer).Select(c => c.BelID));
                foreach (var s in belnetor.RENROZO.Helpers.BasicFunctions.SplitHashSet(belIds, 1000))
                {
                    WareneinsatzSeriennummernData.Rebuild(conn, trans, mandant.Id, new HashSet<int>(s), true, mandant.GetMitarbeiternummer(mandant.Benutzer.Name), true);
                    WareneinsatzPpsData.UpdateVerarbeitet(conn, trans, mandant.Id, WareneinsatzPpsType.PpsSeriennummer, s.ToArray());
                }
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
