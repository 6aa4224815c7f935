/*
 * Reads the analysis rows for one batch (Charge) of an article within a client from
 * dalnoViaAnalysen.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Data
{
    using belnetor.Sage100.Wawi.Etikettierung.Entities;
    using belnetor.Shared.Data;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;

    public static class ChargeAnalyseData
    {
        #region Private fields

        private const string _table = "dalnoViaAnalysen";

        private const string _clause = "Mandant = @Mandant and Artikelnummer = @Artikelnummer and Charge = @Charge";

        #endregion Private fields

        #region Public methods

        /// <summary>
        /// Returns all rows matching client, article number and batch as a list, empty when none
        /// match; the query filters on those three values only, so auspraegungId does not narrow
        /// the result.
        /// </summary>
        public static List<ChargeAnalyseItem> Get(IDbConnection conn, IDbTransaction trans, short mandant, string artikelnummer, string charge, int auspraegungId)
        {
            var param = new
            {
                Mandant = mandant,
                Artikelnummer = artikelnummer,
                Charge = charge
            };

            var result = conn.QueryWithUserFields<ChargeAnalyseItem>("select * from dalnoViaAnalysen where Mandant = @Mandant and Artikelnummer = @Artikelnummer and Charge = @Charge", param, trans);

            return result.ToList();
        }
        
    #endregion Public methods
    }
}
