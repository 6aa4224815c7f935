using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    /// <summary>
    /// Reads the packaging-scale orders (weighings) of a batch (dalnoViaVerpackVOrder, written by the scale upload; DDL in 154/sql).
    /// </summary>
    public static class VerpackungVOrderData
    {
        /// <summary>
        /// The rows of the article (Product_No) and batch (ChargeNo) of the company.
        /// </summary>
        public static IEnumerable<ChargeVerpackungVOrderItem> GetList(Mandant man, string artikelnummer, string charge)
        {
            var sql = @"SELECT dalnoViaVerpackVOrder.*, VOrderID AS Id FROM dalnoViaVerpackVOrder
                WHERE Mandant = @Mandant AND Product_No = @Artikelnummer AND ChargeNo = @Charge
                ORDER BY VOrderID";
            return man.MainDevice.Query<ChargeVerpackungVOrderItem>(sql, new { Mandant = man.Id, Artikelnummer = artikelnummer, Charge = charge });
        }
    }
}
