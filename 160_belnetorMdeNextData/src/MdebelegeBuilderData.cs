using belnetor.Data;
using Dapper;
using System.Collections.Generic;
using System.Data;

namespace belnetor.MdeNext.Data
{
    public static class MdebelegeBuilderData
    {
        /// <summary>
        /// Inserts one row per picture within the caller's transaction; an empty sequence writes
        /// nothing.
        /// </summary>
        public static void Insert(IDbConnection conn, IDbTransaction trans, IEnumerable<MdeBelegeBilderItem> items)
        {
            var query = "insert into abaMdeBelegeBilder (Mandant,MachineID,SessionID,MdeBelID,MdeBelPosID,Bild,BildTyp,BildText) values (@Mandant,@MachineID,@SessionID,@MdeBelID,@MdeBelPosID,@Bild,@BildTyp,@BildText)";

            // On SqlServer the Id column is written explicitly, so each item must already carry
            // its Id, for example MaxId plus a running counter.
            if (conn.DBEngine() == DatabaseEngine.SqlServer)
            {
                //Bei SqlServer wird Id eingefügt wegen dem AttachObject
                query = "insert into abaMdeBelegeBilder (Id, Mandant,MachineID,SessionID,MdeBelID,MdeBelPosID,Bild,BildTyp,BildText) values (@Id, @Mandant,@MachineID,@SessionID,@MdeBelID,@MdeBelPosID,@Bild,@BildTyp,@BildText)";
            }
            
            foreach (var item in items)
            {
                conn.Execute(query, item, trans);
            }
        }

        //Einzelabruf ist zu langsam beim SqlServer. Deshalb kann max. ID abgerufen werden und danach wird die Id erhöht.
        public static int MaxId(IDbConnection conn, IDbTransaction trans)
        {
            // On an empty table MAX returns NULL, which ExecuteScalar<int> turns into 0, so
            // numbering starts at 1 after adding one.
            string query = "select MAX(Id) from abaMdeBelegeBilder";

            return conn.ExecuteScalar<int>(query, null, trans);            
        }
    }
}
