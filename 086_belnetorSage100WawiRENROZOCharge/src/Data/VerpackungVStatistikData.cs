using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    /// <summary>
    /// Reads the packaging-scale order statistics of a batch (dalnoViaVerpackVStatistic, written by the scale upload; DDL in 154/sql).
    /// </summary>
    public static class VerpackungVStatistikData
    {
        /// <summary>
        /// The rows of the article (Product_No) and batch (ChargeNo) of the company.
        /// </summary>
        public static IEnumerable<ChargeVerpackungVStatistikItem> GetList(Mandant man, string artikelnummer, string charge)
        {
            var sql = @"SELECT dalnoViaVerpackVStatistic.*, VOrderID AS Id FROM dalnoViaVerpackVStatistic
                WHERE Mandant = @Mandant AND Product_No = @Artikelnummer AND ChargeNo = @Charge
                ORDER BY VOrderID";
            return man.MainDevice.Query<ChargeVerpackungVStatistikItem>(sql, new { Mandant = man.Id, Artikelnummer = artikelnummer, Charge = charge });
        }
    }
}
