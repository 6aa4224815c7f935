/*
 * Lists a table's primary key columns from the SQL Server legacy catalog views, plus the columns
 * that abaMutTabellenSpalten marks as extra key fields for the Mandant. Both sets come back as
 * PrimaryKeyItem rows through one UNION query. Each item derives parameter names and I./D. column
 * references from its column name.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mutation.Data
{
    class PrimaryKeyData
    {

        public static List<PrimaryKeyItem> Get(Mandant man, string table)
        {
            // The first branch keeps primary key columns and marks them with IstZusatzKeyField 0.
            // Variable-length types map to -1 so they bind to true.
            string sql = " SELECT sc.name AS PKName, st.name AS DatentypName,  CONVERT(smallint, IIF(st.variable = 1, -1, 0)) AS IstVariableLaenge, sc.xusertype AS Datentyp,  sc.length AS DatentypLaenge, 0  AS IstZusatzKeyField ";
            sql += " FROM dbo.sysobjects so   INNER JOIN dbo.syscolumns sc   INNER JOIN dbo.systypes st  ON (st.xusertype = sc.xusertype) ON (so.id = sc.id) ";
            sql += " WHERE so.name = @table  ";
            // The correlated subquery yields the column name only when that column appears in the
            // table's PK index, so LEN of ISNULL(...,'') > 0 keeps just those columns.
            sql += " AND LEN(ISNULL((SELECT INDEX_COL(so.name, si.indid, sc_in.colid)  FROM dbo.sysobjects pk, dbo.sysindexes si, dbo.syscolumns sc_in  ";
            sql += " WHERE(si.id = so.id) AND sc_in.id = so.id AND pk.parent_obj = sc.id AND pk.xType = 'PK' AND pk.id = OBJECT_ID(si.name) AND si.indid BETWEEN 1 AND 254  AND (si.status & 64) = 0 AND INDEX_COL(so.name, si.indid, sc_in.colid) = sc.name ), '')) > 0 ";
            // UNION drops exact duplicates only, so a PK column that is also configured as an
            // extra key appears twice, once with 0 and once with -1.
            sql += " UNION ";
            sql += " SELECT sc.name AS PKName, st.name AS DatentypName,  CONVERT(smallint, IIF(st.variable = 1, -1, 0)) AS IstVariableLaenge, sc.xusertype AS Datentyp,  sc.length AS DatentypLaenge,  -1  AS IstZusatzKeyField  ";
            sql += " FROM dbo.sysobjects so ";
            sql += " INNER JOIN  dbo.syscolumns sc ON(so.id = sc.id) INNER JOIN dbo.systypes st ON(st.xusertype = sc.xusertype) ";
            sql += " WHERE so.name = @table";
            sql += " AND sc.name IN(SELECT Spalte FROM abaMutTabellenSpalten ts WHERE ts.Mandant = @mandant AND ts.IstZusatzKeyField = -1 and ts.Tabelle = @table) ";

            return GenericDeviceDapper.Query<PrimaryKeyItem>(man.MainDevice, sql, new { mandant = man.Id , table  }).ToList();
        }

    }

    public class PrimaryKeyItem
    {
        public string PKName { get; set; }
        public string PKNameINSERT => $@"@{PKName}INSERT" ;
        public string IPKName => $@"I.{PKName}";
        public string PKNameDELETE => $@"@{PKName}DELETE"; 
        public string DPKName => $@"D.{PKName}" ;
        public string PKNameAktion => $@"@{PKName}$Aktion$" ;

        public string DatentypName { get; set; }
        public bool IstVariableLaenge { get; set; }
        public short Datentyp { get; set; }
        public short DatentypLaenge { get; set; }
        public bool IstZusatzKeyField { get; set; }
    }
}
