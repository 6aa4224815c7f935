/*
 * Sets the lock flag of a Mandant's periods for one year by overall period number: -1 for all
 * periods up to a boundary, or 0 for all from it onward. Both methods use the caller's transaction
 * when given one; otherwise they begin their own, commit it, and roll it back on failure.
 */
using System;
using System.Data;

using Dapper;

namespace belnetor.Sage100.Wawi.Extension.Data
{
    public class PeriodeData
    {
        /// <summary>
        /// Inclusive upper bound: periodeGesamt 3 sets the flag on periods numbered 3 and lower.
        /// </summary>
        public static void ExecuteSperren(IDbConnection conn, IDbTransaction tran, Int16 manId, Int16 jahr, Int32 periodeGesamt)
        {
            bool ownConnection = false;

            try
            {
                if (tran == null)
                {
                    tran = conn.BeginTransaction();
                    ownConnection = true;
                }

                string sql = "UPDATE ELBELORMandantenPerioden SET USER_IstGesperrtWawi = -1 WHERE Mandant = @mandant AND Jahr = @jahr AND PeriodeGesamt <= @periodeGesamt";

                conn.Execute(sql, new { mandant = manId, jahr = jahr, periodeGesamt = periodeGesamt }, tran);

                if (ownConnection)
                    tran.Commit();

                // Reset after the commit so the finally block rolls back only when the update or
                // the commit threw.
                ownConnection = false;
            }
            finally
            {
                if (ownConnection)
                    tran.Rollback();
            }
        }

        /// <summary>
        /// Inclusive lower bound: periodeGesamt 3 clears the flag on period 3 and every later
        /// number of that year.
        /// </summary>
        public static void ExecuteEntsperren(IDbConnection conn, IDbTransaction tran, Int16 manId, Int16 jahr, Int32 periodeGesamt)
        {
            bool ownConnection = false;

            try
            {
                if (tran == null)
                {
                    tran = conn.BeginTransaction();
                    ownConnection = true;
                }

                string sql = "UPDATE ELBELORMandantenPerioden SET USER_IstGesperrtWawi = 0 WHERE Mandant = @mandant AND Jahr = @jahr AND PeriodeGesamt >= @periodeGesamt";

                conn.Execute(sql, new { mandant = manId, jahr = jahr, periodeGesamt = periodeGesamt }, tran);

                if (ownConnection)
                    tran.Commit();

                ownConnection = false;
            }
            finally
            {
                if (ownConnection)
                    tran.Rollback();
            }
        }
    }
}
