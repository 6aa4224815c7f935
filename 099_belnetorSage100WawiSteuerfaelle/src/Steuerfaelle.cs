/*
 * Loads rows of the table abaSteuerfaelle into Steuerfaelle objects through
 * GenericDeviceDapper.Query on the mandant's MainDevice. The rows are filtered on mandant id,
 * Abgangsort, RELand and LiefLand.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Steuerfaelle
{
    /// <summary>
    /// Holds one row of abaSteuerfaelle, as selected with select * in SteuerfaelleData.Get.
    /// </summary>
    public class Steuerfaelle
    {
        public Int16 Mandant { get; set; }
        public string RELand { get; set; }
        public string LiefLand { get; set; }
        public string Abgangsort { get; set; }
        public int Besteuerung { get; set; }

        public string IGSteuerfreiText { get; set; }
    }

    public class SteuerfaelleData
    {
        public static IEnumerable<Steuerfaelle> Get(Renlarex.OfficeLine.Engine.Mandant mandant, string abgangsort, string rELand, string lieferland)
        {
            // The readuncommitted hint reads without shared locks, so rows from transactions that
            // have not yet committed can be returned. All four filters are exact matches, so a
            // call can return no row or several rows.
            string sql = @"select * from abaSteuerfaelle with (readuncommitted) where Mandant = @Mandant and Abgangsort = @abgangsort and RELand = @rELand and LiefLand = @lieferland";

            #region neu
            Int16 mandantId = mandant.Id;
            // Each property name matches one @-parameter in the SQL. Mandant receives the numeric
            // id, not the Mandant object.
            var parameters = new 
            {
                Mandant = mandantId,
                abgangsort = abgangsort,
                rELand = rELand,
                lieferland = lieferland,
            };

            return belnetor.Sage100.Integration.Data.GenericDeviceDapper.Query<Steuerfaelle>(mandant.MainDevice, sql, parameters);
            #endregion
        }
    }
}
