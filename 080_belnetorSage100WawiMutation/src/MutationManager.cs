/*
 * Generates and installs SQL Server triggers that log row changes of configured tables into
 * abaMutProtokoll, abaMutProtokollPKey and abaMutProtokollDetails, and deactivates or drops those
 * triggers again. CreateTrigger is the entry point. For all tables it confirms open trigger
 * messages and then calls back into itself once per configured table. For one table,
 * CreateTriggerIntern validates the abaMutTabellen entry, optionally drops the old trigger, reads
 * key and column metadata, and joins string fragments into one CREATE TRIGGER statement. Failures
 * set the caller's cancel flag and cancelMessage by reference and then rethrow. All work runs on
 * the Mandant's MainDevice connection and transaction.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mutation.Data;
using belnetor.Shared.Data.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mutation
{
    public class MutationManager
    {
        #region Methods (public)

        /// <summary>
        /// Rejects only an active entry that logs none of insert, delete or update. An inactive
        /// entry passes whatever its flags are. Example: Aktiv true with all three flags false
        /// returns false; Aktiv false with the same flags returns true.
        /// </summary>
        public static bool Validate(MutTabelleItem mutTabelleItem)
        {
            if (mutTabelleItem.Aktiv && !mutTabelleItem.MitInsert && !mutTabelleItem.MitDelete && !mutTabelleItem.MitUpdate)
                return false;
            return true;
        }

        /// <summary>
        /// Confirms pending trigger messages only for the all-tables run. The per-table calls that
        /// CreateTriggerIntern makes back into this method pass allTables false, so they do not
        /// repeat the update.
        /// </summary>
        public static void CreateTrigger(Mandant man, bool allTables, string table, bool deleteTrigger, ref bool cancel, ref string cancelMessage)
        {

            TraceLog.LogVerbose("BEGIN CreateTrigger");
            if (allTables)
                SetTriggerMeldungenBestaetigt(man);

            CreateTriggerIntern(man, allTables, table, deleteTrigger, ref cancel, ref cancelMessage);

            TraceLog.LogVerbose("END CreateTrigger");
        }

        public static void SetTriggerMeldungenBestaetigt(Mandant man)
        {
            // ISNULL treats a missing IstBestaetigt as 0, so NULL and 0 rows are both set to -1
            // with the current user name and server time. Rows already at -1 keep their earlier
            // user and date.
            string sql = "UPDATE abaMutProtokollTrigger SET IstBestaetigt = -1, BenutzerBestaetigt = @BenutzerName, DatumBestaetigt = GetDate() WHERE ISNULL(IstBestaetigt, 0) <> -1";
            try
            {
                man.MainDevice.Execute(sql, new { BenutzerName = man.Benutzer.Name });
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Works in two modes. With allTables it loops over the configured tables and marks them
        /// active; otherwise it builds the trigger text for one table. The fragments below are
        /// joined in a fixed order, so the cursor SELECT columns and the FETCH INTO variables must
        /// stay in the same order.
        /// </summary>
        public static void CreateTriggerIntern(Mandant man, bool allTables, string table, bool deleteTrigger, ref bool cancel, ref string cancelMessage)
        {

            string sqlInsertTrigger = string.Empty; //Insert trigger
            string triggerHeader = string.Empty; //Trigger variable initialization
            string insertAenderungsProtokoll = string.Empty; //Insert to tabel abaMutProtokoll
            string sqlInsertDetails = string.Empty; //Insert to Table abaMutProto kollDetails
            string sqlInsertProtokoll = string.Empty; //Insert of the root entry on the first change
            string primaryKeyInsertList = string.Empty; //FETCH NEXT statement of the cursor
            // Cursor column list: one INSERTED/DELETED pair of key columns for each key column
            // other than Mandant.
            string sqlInsertTriggerBody = string.Empty;
            // Join condition that pairs INSERTED and DELETED rows on every key column, Mandant
            // included.
            string whereTriggerClause = string.Empty;
            // Row filter comparing each key column with its cursor variable. Its $Aktion$
            // placeholder is replaced later to address the DELETED or INSERTED side.
            string selectAenderungsProtokoll = string.Empty;
            string tableMandatory = "dbo." + table; //qualified name of the undelying table for the logging
            // Name of the first key column; its insert and delete variables decide which action a
            // cursor row stands for.
            string firstPrimaryKey = string.Empty;
            bool tableContainsMandant = false;

            //if allTables == true then create trigger for all tables in tableMutabbleItemList
            //else create for only one table
            if (allTables)
            {
                // The Aktiv flags set in the loop are written back in a single UpdateAktiv call,
                // after a trigger exists for every entry.
                List<MutTabelleItem> mutTabelleItemList = (MutTabellenData.GetList(man, false) as List<MutTabelleItem>);
                foreach (MutTabelleItem mutTabelleItem in mutTabelleItemList)
                {
                    // A null entry ends the method at once, before UpdateAktiv. Triggers already
                    // created for earlier entries stay, but their Aktiv flags are not saved.
                    if (mutTabelleItem == null || mutTabelleItemList.Count == 0)
                        return;
                    // Each call goes through CreateTrigger with allTables false, so it takes the
                    // single-table path below and forwards the same cancel and cancelMessage
                    // references.
                    CreateTrigger(man, false, ConversionHelper.ToString(mutTabelleItem.Tabelle), deleteTrigger , ref cancel, ref cancelMessage);
                    mutTabelleItem.Aktiv = true;
                }
                MutTabellenData.UpdateAktiv(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mutTabelleItemList);
            }
            else
            {

                MutTabelleItem mutTabelle = MutTabellenData.GetItem(man, table);

                // A validation failure is reported through cancel and cancelMessage without an
                // exception, unlike the other failures in this method.
                if (!Validate(mutTabelle))
                {
                    cancel = true;
                    cancelMessage = "Trigger konnte nicht erstellt werden. Die Validierung ist fehlgeschlagen. Prüfen sie die Konfiguration!";
                    return;
                }

                string nUni = string.Empty;
                // UniCodeExists checks the whole database, so every generated trigger uses the
                // same value type. On a hit, mutType becomes Nvarchar(255) and mutType50 becomes
                // Nvarchar(50).
                if (UniCodeExists(man))
                    nUni = "N";

                //Example: N varchar(255)
                string mutType = nUni + "varchar(255)"; //N, because Unicode columns are possible
                string mutType50 = nUni + "varchar(50)";            

                // A blank table name skips all remaining work and leaves cancel unset.
                if (!string.IsNullOrWhiteSpace(table))
                {
                    //delete old trigger for this table
                    try
                    {
                        if (deleteTrigger)
                            DeleteTrigger(man, table, ref cancel, ref cancelMessage);
                    }
                    catch
                    {
                        // DeleteTrigger fills cancelMessage before it rethrows, so the generic
                        // ErrTriggerDelete text is used only when no message has been set yet.
                        cancel = true;
                        if (string.IsNullOrWhiteSpace(cancelMessage))
                            cancelMessage = string.Format(Properties.Resources.ErrTriggerDelete, table);
                        throw;
                    }

                    //exist for this table a column Mandant?
                    tableContainsMandant = MitMandantInTabelle(man, table);

                    //determin primary key columns names
                    List<PrimaryKeyItem> primaryKeyItemList = PrimaryKeyData.Get(man, table);
                    string sqlPKNameInsert, sqlPKNameDelete;

                    try
                    {

                        primaryKeyInsertList = string.Empty;
                        insertAenderungsProtokoll = string.Empty;
                        // Without key columns the FETCH header stays empty. With a Mandant column
                        // the client pair comes first, matching the I.Mandant and D.Mandant
                        // columns that the cursor SELECT lists first.
                        if (primaryKeyItemList.Count != 0 )
                        {
                            /* Fetch Header */
                            primaryKeyInsertList += " FETCH NEXT FROM curMutProtokoll INTO";
                            if (tableContainsMandant)
                                primaryKeyInsertList += " @MandantInsert, @MandantDelete\n";
                        }

                        /* Insert Pimärschlüsselmeldungsprotokoll */
                        foreach (PrimaryKeyItem primaryKeyItem in primaryKeyItemList)
                        {

                            // One abaMutProtokollPKey insert is built for each key column, Mandant
                            // included. It stores the key value converted to mutType. The text
                            // still holds $Aktion$, which becomes Delete or Insert when the
                            // fragment is placed in the delete or insert branch.
                            insertAenderungsProtokoll += "/* Primärschlüssel in Protokollierungstabelle schreiben (je Primärschlüsselspalte) */ \n" +
                                                          " INSERT INTO abaMutProtokollPKey (Mandant, AenderungsID, Spalte, Datentyp, DatentypName, DatentypLaenge, Wert, IstZusatzKeyField ) VALUES (";
                            insertAenderungsProtokoll += tableContainsMandant ? "@Mandant$Aktion$" : "0";   //if yes, then built INSERT INTO abaMutProtokollPKey ... (Mandant).. But if not then take Pseudomandant of 0 with this logging abaMutProtokoll has not Mandant
                            insertAenderungsProtokoll += string.Format(", @AenderungsID, {0}, {1}, {2}, {3}, ",
                                                         SqlStrings.ToSqlString(primaryKeyItem.PKName), primaryKeyItem.Datentyp, SqlStrings.ToSqlString(primaryKeyItem.DatentypName), primaryKeyItem.DatentypLaenge) +
                                                         " CONVERT(" + mutType + ", " + primaryKeyItem.PKNameAktion + ")";
                            // IstZusatzKeyField is written as -1 for true and 0 for false, the
                            // same boolean convention the generated SQL uses when it tests
                            // MitDelete and Aktiv.
                            insertAenderungsProtokoll += primaryKeyItem.IstZusatzKeyField ? ", -1)\n" : ", 0)\n";

                            // Mandant is left out of the declarations, cursor columns and FETCH
                            // variables. @MandantInsert and @MandantDelete are declared as
                            // smallint in the fixed trigger header and fetched separately.
                            if (primaryKeyItem.PKName != "Mandant")
                            {
                                triggerHeader +=
                                                         " DECLARE " + primaryKeyItem.PKNameINSERT + " " + primaryKeyItem.DatentypName + " ";
                                // Only types flagged IstVariableLaenge get a length suffix.
                                // Example: a varchar key of length 20 is declared with varchar
                                // (20); an int key is declared with int alone.
                                triggerHeader += primaryKeyItem.IstVariableLaenge ? "(" + primaryKeyItem.DatentypLaenge + ")\n" : "\n";

                                triggerHeader +=
                                                        " DECLARE " + primaryKeyItem.PKNameDELETE + " " + primaryKeyItem.DatentypName + " ";
                                triggerHeader += primaryKeyItem.IstVariableLaenge ? "(" + primaryKeyItem.DatentypLaenge + ")\n" : "\n";

                                //built Fetch  Next without the ' just zhe columns names
                                if (tableContainsMandant || sqlInsertTriggerBody.Length > 0)
                                    if (primaryKeyInsertList.Length > 0)
                                        primaryKeyInsertList += ", ";
                                primaryKeyInsertList += " " + primaryKeyItem.PKNameINSERT + ", " + primaryKeyItem.PKNameDELETE;

                                if (sqlInsertTriggerBody.Length > 0)
                                    sqlInsertTriggerBody += ", ";
                                sqlInsertTriggerBody += " " + primaryKeyItem.IPKName + ", " + primaryKeyItem.DPKName;                               
                            }

                            // Every key column, Mandant included, is added to the join condition
                            // with AND between the conditions.
                            if (whereTriggerClause.Length > 0)
                                whereTriggerClause += " AND";
                            whereTriggerClause += " " + primaryKeyItem.IPKName + " = " + primaryKeyItem.DPKName;
                            
                            if (selectAenderungsProtokoll.Length > 0)
                                selectAenderungsProtokoll += " AND";
                            selectAenderungsProtokoll +=" " + primaryKeyItem.PKName + " = " + primaryKeyItem.PKNameAktion;
                            if (firstPrimaryKey.Length == 0)
                                firstPrimaryKey = primaryKeyItem.PKName;
                        }
                    }
                    catch
                    {
                        // Any exception while the key metadata is read is reported as a missing
                        // primary key for the table and then rethrown.
                        cancel = true;
                        cancelMessage = string.Format(Properties.Resources.ErrNoPrimaryKey, table);
                        throw;
                    }

                    // The generated SQL uses these names, so they must be declared: by the fixed
                    // header when the first key is Mandant, giving @MandantInsert, and by the
                    // PKNameINSERT and PKNameDELETE declarations otherwise.
                    sqlPKNameInsert = "@" + firstPrimaryKey + "Insert";
                    sqlPKNameDelete = "@" + firstPrimaryKey + "Delete";

                    //Body from trigger
                    try
                    {
                        // TriggerDefinition supplies the text between CREATE TRIGGER and AS.
                        // @FirstEntry records whether the root protocol row for the current cursor
                        // row has been written; @Action holds the action text for the insert
                        // branch.
                        sqlInsertTrigger += " CREATE TRIGGER " + mutTabelle.TriggerDefinition + " \n" +
                                            " AS SET QUOTED_IDENTIFIER ON \n" +
                                            " DECLARE @FirstEntry smallint \n" +
                                            " DECLARE @AenderungsID int \n" +
                                            " DECLARE @WertAlt " + mutType + " \n" +
                                            " DECLARE @WertNeu " + mutType + " \n" +
                                            " DECLARE @Action " + mutType50 + " \n" +
                                            " DECLARE @MandantInsert smallint \n" +
                                            " DECLARE @MandantDelete smallint \n";

                        // For this table, when the column exists, the trigger returns without
                        // logging whenever UPDATE() reports the column as set. In SQL Server that
                        // holds for every INSERT and for updates that assign the column.
                        if (table == "ELBELORArtikelVarianten" && man.MainDevice.RealConnection().ColumnExists(man.MainDevice.RealTransaction(), "ELBELORArtikelVarianten", "USER_WiederbeschaffungszeitGewoehnlich"))
                        {
                            sqlInsertTrigger += "\n IF UPDATE(USER_WiederbeschaffungszeitGewoehnlich) RETURN \n";
                        }

                        sqlInsertTrigger += triggerHeader +
                                            " SET @FirstEntry = 0\n";

                        if (!tableContainsMandant)
                            //Set Variable because in this table no mandant exists
                            sqlInsertTrigger += " SET @MandantInsert = 0 SET @MandantDelete = 0\n";

                        //Creates the 'Cursor'
                        sqlInsertTrigger += " DECLARE curMutProtokoll\n" +
                                            " CURSOR FOR\n";
                        // The column order here must match the FETCH INTO list: the client pair
                        // first when present, then one insert/delete pair for each key that is not
                        // Mandant.
                        sqlInsertTrigger += tableContainsMandant ? " SELECT I.Mandant, D.Mandant, " + sqlInsertTriggerBody + " " : " SELECT " + sqlInsertTriggerBody + " \n";
                        // The FULL OUTER JOIN yields a NULL insert side for deleted rows, a NULL
                        // delete side for inserted rows, and both sides for updates that keep the
                        // key. An update that changes a key value shows up as one delete row and
                        // one insert row. The trigger ends early when @@Cursor_Rows is 0.
                        sqlInsertTrigger += " FROM INSERTED I FULL OUTER JOIN DELETED D ON " + whereTriggerClause +
                                            " OPEN curMutProtokoll IF @@Cursor_Rows = 0 BEGIN CLOSE curMutProtokoll DEALLOCATE curMutProtokoll RETURN END";

                        // The first FETCH comes before the loop, and the same FETCH text is
                        // appended again at the end of the loop body. The values are reset for
                        // each row so that nothing carries over from the previous row.
                        sqlInsertTrigger += " " + primaryKeyInsertList +
                                            " WHILE (@@FETCH_STATUS = 0) BEGIN SET @FirstEntry = 0 SET @WertAlt = NULL SET @WertNeu = NULL SET @Action = '' \n";

                        //DELETE
                        sqlInsertTrigger += " /* DELETE */ \n" +
                                            " IF ( " + sqlPKNameInsert + " IS NULL) AND NOT(" + sqlPKNameDelete + " IS NULL) BEGIN \n" +
                                            " /* Ist die Tabelle für den Mandant zum Protokollieren konfiguriert */ \n" +
                                            " IF EXISTS(SELECT 1 FROM abaMutTabellen  WHERE (Tabelle = " + SqlStrings.ToSqlString(table) + ")";
                        // For tables without a Mandant column, the configuration row of client 0
                        // decides, matching the 0 that the earlier SET assigns to @MandantDelete.
                        sqlInsertTrigger += tableContainsMandant ? " AND (Mandant = @MandantDelete)" : "AND (Mandant = 0)";
                        sqlInsertTrigger += " AND (MitDelete = -1) AND (Aktiv = -1)) BEGIN \n";

                        // Once the configuration check passes, the delete branch writes the root
                        // row straight away, unlike the insert branch, which waits for a changed
                        // value. Benutzer is the principal name with '_OLSys_' removed, cut to 128
                        // characters.
                        sqlInsertTrigger += " /* neue TAN für Tabelle ermitteln */ \n" +
                                            " EXEC spSysTan 'abaMutProtokoll', @MandantDelete, 1, @AenderungsID OUTPUT \n" +
                                            " /* Datensatz in Protokollierungstabelle (ROOT) schreiben */ \n" +
                                            " INSERT INTO abaMutProtokoll ( Mandant, AenderungsID, Aktion, Datum, Benutzer, Tabelle )" +
                                            " VALUES ( @MandantDelete, @AenderungsID,"+ SqlStrings.ToSqlString(Properties.Resources.NLS_Record_Delete) +"  , GetDate(), SUBSTRING(REPLACE(dbo.fnGetPrincipalName(), '_OLSys_', ''), 1, 128), " + SqlStrings.ToSqlString(table) + " )";

                        try
                        {
                            // Lists the columns configured for this table and client that still
                            // exist in syscolumns. WITH (ReadUnCommitted) reads without waiting on
                            // locks held by other transactions.
                            string columnListEmptyQuery = " SELECT abaMutTabellenSpalten.Spalte FROM abaMutTabellenSpalten WITH (ReadUnCommitted) WHERE (Tabelle = @table) AND ISNULL(IstZusatzKeyField,0) = 0";
                            columnListEmptyQuery += tableContainsMandant ? " AND (Mandant = @MandantID)" : " AND (Mandant = 0)";
                            columnListEmptyQuery += " AND EXISTS (SELECT 1 FROM dbo.syscolumns INNER JOIN dbo.sysobjects ON dbo.syscolumns.id = dbo.sysobjects.id WHERE (dbo.sysobjects.name = abaMutTabellenSpalten.Tabelle) AND (dbo.syscolumns.name = abaMutTabellenSpalten.Spalte))\n";

                            IEnumerable<string> columnListEmpty = man.MainDevice.QueryString(columnListEmptyQuery, new { table = table, MandantID = man.Id }, true);

                            if (columnListEmpty.ToList().Count > 0 || columnListEmpty.ToList() != null)
                            {

                                // The column list used below comes from this query. It returns all
                                // columns of the table whose type code is outside the listed set,
                                // minus those marked IstAusschluss = -1 for the client (client 0
                                // when the table has no Mandant column), ordered by name.
                                columnListEmptyQuery = " SELECT dbo.syscolumns.name AS Spalte FROM dbo.syscolumns INNER JOIN dbo.sysobjects ON dbo.syscolumns.id = dbo.sysobjects.id WHERE (dbo.sysobjects.name = @table) AND (dbo.syscolumns.xtype NOT IN (34, 35, 36, 98, 99, 189, 241 )) AND dbo.syscolumns.name not IN(SELECT abaMutTabellenSpalten.Spalte FROM abaMutTabellenSpalten WHERE Mandant = @MandantID AND abaMutTabellenSpalten.Tabelle = @table AND abaMutTabellenSpalten.IstZusatzKeyField = 0 and ISNULL(abaMutTabellenSpalten.IstAusschluss,0) = -1 ) ORDER BY dbo.syscolumns.name asc";
                                columnListEmpty = man.MainDevice.QueryString(columnListEmptyQuery, new { table = table, FIELD_TYPE_NOT_USED = Constants.FIELD_TYPE_NOT_USED, MandantID = tableContainsMandant ? man.Id : 0 }, true);
                            
                            }
                        
                            string haveTableColumnsQuery = "SELECT dbo.syscolumns.name AS Spalte FROM dbo.syscolumns INNER JOIN dbo.sysobjects ON dbo.syscolumns.id = dbo.sysobjects.id";
                            haveTableColumnsQuery += " WHERE (dbo.sysobjects.name = @table) AND (dbo.syscolumns.xtype NOT IN (34, 35, 36, 98, 99, 189, 241))";
                            haveTableColumnsQuery += " AND dbo.syscolumns.name IN(SELECT abaMutTabellenSpalten.Spalte FROM abaMutTabellenSpalten WHERE Mandant = @MandantID AND abaMutTabellenSpalten.Tabelle = @table AND abaMutTabellenSpalten.IstZusatzKeyField = 0 and ISNULL(abaMutTabellenSpalten.IstAusschluss,0) = 0 ) ORDER BY dbo.syscolumns.name asc";
                            IEnumerable<string> haveColumns = man.MainDevice.QueryString(haveTableColumnsQuery, new { table = table, MandantID = man.Id }, true);

                            sqlInsertDetails = string.Empty;
                            // In the delete branch @WertNeu stays NULL, so a detail row is written
                            // for each column whose old value is neither NULL nor empty. Example:
                            // old value 'A' gives WertAlt 'A' and WertNeu NULL; old value NULL
                            // gives no row. sqlInsertProtokoll is still empty here, so no second
                            // root row is written.
                            foreach (string columns in columnListEmpty)
                            {
                                // in this table 'table' in the column 'columns' schreibe die Detaildaten in die Tabelle
                                sqlInsertDetails += " /* Details in Protokollierungstabelle schreiben (je Spalte) */ \n" +
                                                    "  SELECT @WertAlt = CONVERT(" + mutType + ", [" + columns + "]) FROM DELETED WHERE " + selectAenderungsProtokoll.Replace("$Aktion$", "DELETE") + "\n" +
                                                    " IF ISNULL(@WertAlt, '') <> ISNULL(@WertNeu, '') BEGIN " + sqlInsertProtokoll + "\n" +
                                                    " INSERT INTO abaMutProtokollDetails ( Mandant, AenderungsID, Spalte, WertAlt, WertNeu)\n" +
                                                    " VALUES ( @MandantDelete , @AenderungsID, " + SqlStrings.ToSqlString(columns) + ", @WertAlt, @WertNeu)\n ";
                                sqlInsertDetails += " END\n";
                            }

                            sqlInsertTrigger += sqlInsertDetails;

                        }
                        catch
                        {
                            throw;
                        }

                        sqlInsertTrigger += insertAenderungsProtokoll.Replace("$Aktion$", "Delete"); //$Aktion$ is replaced without Table Mandant with MandantDelete
                        // Closes the configuration IF EXISTS and the IF on the delete-side key.
                        sqlInsertTrigger += " END END \n";

                        //INSERT & UPDATE
                        sqlInsertTrigger += " /* UPDATE und INSERT */ \n" +
                                            " IF NOT(" + sqlPKNameInsert + " IS NULL) BEGIN \n" +
                                            " /* Ist die Tabelle für den Mandant zum Protokollieren konfiguriert */ \n" +
                                            " IF EXISTS(SELECT 1 FROM abaMutTabellen  WHERE (Tabelle = " + SqlStrings.ToSqlString(table) + ")";
                        sqlInsertTrigger += tableContainsMandant ? " AND (Mandant = @MandantInsert)" : " AND (Mandant = 0)";
                        // Either MitUpdate or MitInsert enables this branch for both inserts and
                        // updates. The action text then depends only on whether the delete-side
                        // key variable is set.
                        sqlInsertTrigger += " AND ((MitUpdate = -1) OR (MitInsert = -1)) AND (Aktiv = -1)) BEGIN" +
                                             " IF NOT(" + sqlPKNameDelete + " IS NULL) BEGIN SET @Action = "+ SqlStrings.ToSqlString(Properties.Resources.NLS_Record_Update) +" END" +
                                             " ELSE BEGIN SET @Action = "+ SqlStrings.ToSqlString(Properties.Resources.NLS_Record_Insert) +" END";

                        // This is the deferred root write. It is pasted into every changed-column
                        // block, and @FirstEntry makes sure the TAN, the root row and the key rows
                        // are created at most once per cursor row, and only at the first changed
                        // column. An update that changes no listed value leaves no protocol rows.
                        sqlInsertProtokoll += " IF @FirstEntry = 0 BEGIN \n" +
                                                 " /* neue TAN für Tabelle ermitteln */ \n" +
                                                 " EXEC spSysTan 'abaMutProtokoll', @MandantInsert, 1, @AenderungsID OUTPUT \n" +
                                                 " /* Datensatz in Protokollierungstabelle (ROOT) schreiben */ \n" +
                                                 " INSERT INTO abaMutProtokoll ( Mandant, AenderungsID, Aktion, Datum, Benutzer, Tabelle ) VALUES ( @MandantInsert, @AenderungsID, @Action , GetDate(), SUBSTRING(REPLACE(dbo.fnGetPrincipalName(), '_OLSys_', ''), 1, 128), " + SqlStrings.ToSqlString(table) + " )";
                        sqlInsertProtokoll += insertAenderungsProtokoll.Replace("$Aktion$", "Insert");

                        sqlInsertProtokoll += " SET @FirstEntry = 1 END";

                        try
                        {
                            // Same two-step column lookup as in the delete branch; its result
                            // drives the insert/update details.
                            string columnListEmptyQuery = " SELECT abaMutTabellenSpalten.Spalte FROM abaMutTabellenSpalten WITH (ReadUnCommitted) WHERE (Tabelle = @table) AND ISNULL(IstZusatzKeyField,0) = 0";
                            columnListEmptyQuery += tableContainsMandant ? " AND (Mandant = @MandantID)" : " AND (Mandant = 0)";
                            columnListEmptyQuery += " AND EXISTS (SELECT 1 FROM dbo.syscolumns INNER JOIN dbo.sysobjects ON dbo.syscolumns.id = dbo.sysobjects.id WHERE (dbo.sysobjects.name = abaMutTabellenSpalten.Tabelle) AND (dbo.syscolumns.name = abaMutTabellenSpalten.Spalte))\n";

                            IEnumerable<string> columnListEmpty = man.MainDevice.QueryString(columnListEmptyQuery, new { table = table, MandantID = man.Id }, true);


                            if (columnListEmpty.ToList().Count > 0 || columnListEmpty.ToList() != null)
                            {
                                columnListEmptyQuery = " SELECT dbo.syscolumns.name AS Spalte FROM dbo.syscolumns INNER JOIN dbo.sysobjects ON dbo.syscolumns.id = dbo.sysobjects.id WHERE (dbo.sysobjects.name = @table) AND (dbo.syscolumns.xtype NOT IN (34, 35, 36, 98, 99, 189, 241 )) AND dbo.syscolumns.name not IN(SELECT abaMutTabellenSpalten.Spalte FROM abaMutTabellenSpalten WHERE Mandant = @MandantID AND abaMutTabellenSpalten.Tabelle = @table AND abaMutTabellenSpalten.IstZusatzKeyField = 0 and ISNULL(abaMutTabellenSpalten.IstAusschluss,0) = -1 ) ORDER BY dbo.syscolumns.name asc";
                                columnListEmpty = man.MainDevice.QueryString(columnListEmptyQuery, new { table = table, FIELD_TYPE_NOT_USED = Constants.FIELD_TYPE_NOT_USED, MandantID = tableContainsMandant ? man.Id : 0 }, true);

                            }

                            string haveTableColumnsQuery = "SELECT dbo.syscolumns.name AS Spalte FROM dbo.syscolumns INNER JOIN dbo.sysobjects ON dbo.syscolumns.id = dbo.sysobjects.id WHERE (dbo.sysobjects.name = @table) AND (dbo.syscolumns.xtype NOT IN (34, 35, 36, 98, 99, 189, 241)) AND dbo.syscolumns.name IN(SELECT abaMutTabellenSpalten.Spalte FROM abaMutTabellenSpalten WHERE Mandant = @MandantID AND abaMutTabellenSpalten.Tabelle = @table AND abaMutTabellenSpalten.IstZusatzKeyField = 0 and ISNULL(abaMutTabellenSpalten.IstAusschluss,0) = 0 ) ORDER BY dbo.syscolumns.name asc";
                            // haveColumns holds the included columns (IstAusschluss 0) for the
                            // client, or for client 0 without a Mandant column. The loop below
                            // uses it to complete a logged change.
                            IEnumerable<string> haveColumns = man.MainDevice.QueryString(haveTableColumnsQuery, new { table = table, MandantID = tableContainsMandant ? man.Id : 0 }, true);

                            sqlInsertDetails = string.Empty;
                            // For an INSERT, DELETED has no matching row, so the SELECT leaves
                            // @WertAlt at the NULL set at the top of the loop, and each new value
                            // other than NULL or empty is logged. For an UPDATE, only differing
                            // values are logged. Example: old 'A' and new 'B' give one detail row;
                            // old and new 'A' give none.
                            foreach (string columns in columnListEmpty)
                            {
                                // in this table 'table' in the column 'columns' schreibe die Detaildaten in die Tabelle
                                sqlInsertDetails += " /* Details in Protokollierungstabelle schreiben (je Spalte) */ \n" +
                                                    "  SELECT @WertAlt = CONVERT(" + mutType + ", [" + columns + "]) FROM DELETED WHERE " + selectAenderungsProtokoll.Replace("$Aktion$", "DELETE") + "\n" +
                                                    " SELECT @WertNeu = CONVERT(" + mutType + ", [" + columns + "]) FROM INSERTED WHERE " + selectAenderungsProtokoll.Replace("$Aktion$", "INSERT") + "\n" +
                                                    " IF ISNULL(@WertAlt, '') <> ISNULL(@WertNeu, '') BEGIN " + sqlInsertProtokoll + "\n" +
                                                    " INSERT INTO abaMutProtokollDetails ( Mandant, AenderungsID, Spalte, WertAlt, WertNeu)\n" +
                                                    " VALUES ( @MandantInsert , @AenderungsID, " + SqlStrings.ToSqlString(columns) + ", @WertAlt, @WertNeu)\n ";
                                // Inside the changed-value block, every other included column that
                                // has no detail row yet for this AenderungsID is recorded with its
                                // old value as both WertAlt and WertNeu. The entry then shows
                                // these columns even when they are unchanged.
                                foreach (string spalte in haveColumns.Where(p => p != columns))
                                {
                                    if (columns == spalte)
                                        continue;
                                    else
                                        sqlInsertDetails += " IF NOT EXISTS (SELECT 1 FROM abaMutProtokollDetails WHERE abaMutProtokollDetails.Mandant = @MandantInsert AND abaMutProtokollDetails.AenderungsID = @AenderungsID AND abaMutProtokollDetails.Spalte = " + SqlStrings.ToSqlString(spalte) + " )\n" +
                                                            " BEGIN SELECT @WertAlt = CONVERT(" + mutType + ", [" + spalte + "]) FROM DELETED WHERE " + selectAenderungsProtokoll.Replace("$Aktion$", "DELETE") + "\n" +
                                                            " INSERT INTO abaMutProtokollDetails ( Mandant, AenderungsID, Spalte, WertAlt, WertNeu)\n" +
                                                            " VALUES ( @MandantInsert , @AenderungsID," + SqlStrings.ToSqlString(spalte) + ", @WertAlt, @WertAlt) END \n ";
                                }
                                // Closes the IF opened for the changed value, so the completion
                                // inserts above run only when this column changed.
                                sqlInsertDetails += "END\n";
                            }

                            sqlInsertTrigger += sqlInsertDetails;
                        }
                        catch
                        {
                            throw;
                        }


                        // These two ENDs close the configuration IF EXISTS and the IF on the
                        // insert-side key.
                        sqlInsertTrigger += " END";
                        sqlInsertTrigger += " END";

                        // The second copy of the FETCH statement sits at the end of the loop body
                        // and advances the cursor before @@FETCH_STATUS is tested again.
                        sqlInsertTrigger += primaryKeyInsertList;

                        // Closes the WHILE loop; the cursor is then closed and deallocated.
                        sqlInsertTrigger += " END";
                        sqlInsertTrigger += " CLOSE curMutProtokoll";
                        sqlInsertTrigger += " DEALLOCATE curMutProtokoll";

                        var preparedParams = new
                        {
                            table,
                            triggerName = mutTabelle.TriggerName,
                            mutType,
                            mutType50,
                            sqlPKNameInsert,
                            sqlPKNameDelete,
                            sqlInsertTriggerBody,
                            tableMandatory = table,
                            whereTriggerClause,
                            selectAenderungsProtokoll
                        };

                        // The complete trigger text is written to the verbose trace before it
                        // runs, so a statement that fails can be read in the log.
                        TraceLog.LogVerbose(sqlInsertTrigger);
                        man.MainDevice.Execute(sqlInsertTrigger,preparedParams);
                    }
                    catch (Exception e)
                    {
                        // Any failure while the trigger is built or executed replaces
                        // cancelMessage with a generic text, overwriting an earlier message, then
                        // the exception is logged and rethrown.
                        cancel = true;
                        cancelMessage = "Fehler beim Erstellen des Triggers.";
                        TraceLog.LogException(e);
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// DEACTIVATE TRIGGER For the chosen Table
        /// </summary>
        public static void DeactivateTrigger(Mandant man, bool allTables, string table, bool deleteTrigger, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("BEGIN DeactivateTrigger");

            try
            {

                var mutTabelle = MutTabellenData.GetItem(man, table);

                if (allTables)
                {
                    // With allTables the entries come from GetList with true. Each trigger is
                    // deactivated and its Aktiv flag cleared, and then UpdateAktiv saves all the
                    // flags together.
                    IEnumerable<MutTabelleItem> mutTabelle2 = MutTabellenData.GetList(man, true);
                    foreach (var item in mutTabelle2)
                    {
                        TraceLog.LogVerbose("DeactivateTrigger {0}", item.Tabelle);
                        // table is overwritten for each entry, so the message built in the catch
                        // names the table being processed when the failure occurred.
                        table = item.Tabelle;
                        item.Aktiv = false;
                        TriggerData.DeactivateTrigger(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), item);
                    }
                    MutTabellenData.UpdateAktiv(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mutTabelle2.ToList());
                }
                else
                {
                    // For one table only the trigger is deactivated; the entry's Aktiv flag is
                    // left unchanged. FirstOrDefault yields null when no configured entry matches
                    // the name.
                    IEnumerable<MutTabelleItem> allMutTabelle = MutTabellenData.GetList(man, false);
                    MutTabelleItem mutTabelle2 = allMutTabelle.FirstOrDefault(p => p.Tabelle == table);
                    TriggerData.DeactivateTrigger(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mutTabelle2);

                }


            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                cancel = true;
                // The message is formatted from ErrTriggerDelete with the table name; cancel is
                // set before the exception is rethrown.
                cancelMessage = string.Format(Properties.Resources.ErrTriggerDelete, table, "Trigger {0} konnte nicht deaktiviert werden. Grund: {1}");
                throw;
            }
            finally
            {
                // Runs on success and on failure, so the BEGIN and END trace lines stay paired.
                TraceLog.LogVerbose("END DeactivateTrigger");
            }
        }

        /// <summary>
        /// DROP TRIGGER
        /// </summary>
        /// <param name="table">Table to delete</param>
        public static void DeleteTrigger(Mandant man, string table, ref bool cancel, ref string cancelMessage)
        {
            // The entry is read outside the try, so a failure in GetItem propagates without
            // setting cancel or cancelMessage.
            var mutTabelle = MutTabellenData.GetItem(man, table);
            try
            {
                TriggerData.DeleteTrigger(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), mutTabelle);
            }
            catch
            {
                cancel = true;
                // The message names the trigger, not the table. CreateTriggerIntern keeps this
                // text because it fills cancelMessage only when it is empty.
                cancelMessage = string.Format(Properties.Resources.ErrTriggerDelete, mutTabelle.TriggerName);
                throw;
            }
        }
        #endregion

        #region Methods (private)

        public static bool MitMandantInTabelle(Mandant man, string table)
        {
            // Matches on the object name and on the column name from
            // Constants.COLUMN_NAME_MANDANT; any returned row counts as the column being present.
            string sql = "SELECT 1 FROM dbo.syscolumns INNER JOIN dbo.sysobjects ON dbo.syscolumns.id = dbo.sysobjects.id WHERE (dbo.sysobjects.name = @table) AND (dbo.syscolumns.name = @Mandant)";
            try
            {
                var result = man.MainDevice.Query<int>(sql, new { table = table, Mandant = Constants.COLUMN_NAME_MANDANT });
                if (result.Count() == 0)
                {
                    return false;
                }
                return true;
            }
            catch
            {
                throw;
            }
        }

        private static bool UniCodeExists(Mandant man)
        {
            //Check, if in the Database a column is with the data type Unicode. If thats the case, the trigger need to change to NVARCHAR instead VARCHAR
            string sqlQuery = "SELECT dbo.sysobjects.name, * FROM dbo.syscolumns INNER JOIN dbo.sysobjects ON dbo.syscolumns.id = dbo.sysobjects.id inner join dbo.systypes on dbo.systypes.xusertype = dbo.syscolumns.xusertype WHERE dbo.systypes.xusertype IN (239, 99, 231) and dbo.sysobjects.type = 'U'";
            var result = man.MainDevice.QueryFirstOrDefault<string>(sqlQuery);
            if (!string.IsNullOrWhiteSpace(result))
                return true;
            else
                return false;
        }
        #endregion
    }
}
