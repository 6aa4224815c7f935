/*
 * Inserts MDE document position reference colli rows into abaMdeBelegePositionenReferenzCollis. It
 * runs one Dapper Execute per item on the caller's connection and transaction. Each @-parameter is
 * filled from the item property of the same name.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;
using Dapper;
using System.Collections.Generic;
using System.Data;

namespace belnetor.Mde.Next.Data.Data
{
    public static class MdeBelegePositionenReferenzCollisData
    {
        public static void Insert(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegPositionReferenzColli> items)
        {
            var query = "insert into abaMdeBelegePositionenReferenzCollis (Mandant,MachineID,SessionID,MdeBelID,MdeBelPosID,ReferenzBelPosID,ReferenzBelPosStID,ReferenzColliID,Charge,Versandeinheit,Belegjahr,StID,GRAI,Menge) values (@Mandant,@MachineID,@SessionID,@MdeBelID,@MdeBelPosID,@ReferenzBelPosID,@ReferenzBelPosStID,@ReferenzColliID,@Charge,@Versandeinheit,@Belegjahr,@StID,@GRAI,@Menge)";
            // An empty sequence runs no statement. Because every insert joins the caller's
            // transaction, a rollback there removes all rows written here.
            foreach (var item in items)
                conn.Execute(query, item, trans);
        }
    }
}
