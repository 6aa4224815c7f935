/*
 * Base for print add-ins that write into a DAO print database tied to a client (Mandant). It keeps
 * that client and database and offers helpers for subclasses. Some check whether tables and fields
 * exist and collect the names that are missing. Others delete or count rows, but only the rows of
 * the current multi-user ConnectionId. Another decides from the client's print-mode property
 * whether the add-in prints a document. Subclasses supply table validation and clearing. Disposing
 * drops the references, and afterwards the Mandant and DbTarget properties throw
 * ObjectDisposedException.
 */
namespace belnetor.Sage100.Wawi.Zusatzkosten.Print.PrintAddin {
  public abstract class PrintAddInBase : System.IDisposable {
    private Renlarex.OfficeLine.Engine.Mandant _man;
    private DAO.Database _dbTarget;

    /// <summary>
    /// Set to false whenever an existence check finds something missing. Nothing shown here sets it
    /// back to true.
    /// </summary>
    private bool _tablesValidated;
    /// <summary>
    /// Comma-separated lists of what was found missing. They build up over all calls until
    /// ClearMissingTablesAndFields resets them.
    /// </summary>
    private System.Text.StringBuilder _missingTables;
    private System.Text.StringBuilder _missingFields;
    private bool _disposed;

    public abstract bool TablesValidated { get; set; }

    public PrintAddInBase(Renlarex.OfficeLine.Engine.Mandant man, DAO.Database dbTarget) {
      this.Initialize(man, dbTarget);
    }

    public abstract bool ValidateTables();
    public abstract void ClearAllPrintTableData();

    #region main Functions
    private void Initialize(Renlarex.OfficeLine.Engine.Mandant man, DAO.Database dbTarget) {
      this._man = man;
      this._dbTarget = dbTarget;
      

      this._missingTables = new System.Text.StringBuilder();
      this._missingFields = new System.Text.StringBuilder();
      this._tablesValidated = false;
    }

    public Renlarex.OfficeLine.Engine.Mandant Mandant {
      get {
        if (this._disposed) throw new System.ObjectDisposedException("Mandant");
        return this._man;
      }
    }
    public DAO.Database DbTarget {
      get {
        if (this._disposed) throw new System.ObjectDisposedException("DbTarget");
        return this._dbTarget;
      }
    }
    /// <summary>
    /// The builder is created on demand, so an empty string, not null, means nothing has been
    /// recorded missing.
    /// </summary>
    public string MissingPrintTables {
      get {
        if (this._missingTables == null) this._missingTables = new System.Text.StringBuilder();
        return this._missingTables.ToString();
      }
    }
    public string MissingPrintTableFields {
      get {
        if (this._missingFields == null) this._missingFields = new System.Text.StringBuilder();
        return this._missingFields.ToString();
      }
    }
    public void ClearMissingTablesAndFields() {
      this._missingFields = new System.Text.StringBuilder();
      this._missingTables = new System.Text.StringBuilder();
    }

    /// <summary>
    /// Prüft ob eine Tabelle existiert
    /// </summary>
    public bool PrintTableExists(string tableName) {
      // An empty name throws ArgumentNullException, the same as null.
      if (string.IsNullOrEmpty(tableName)) throw new System.ArgumentNullException("tableName");
      if (this._missingTables == null) this._missingTables = new System.Text.StringBuilder();

      try {
        // The TableDefs indexer throws for an unknown name. That exception is the only signal used
        // to record the table as missing.
        DAO.TableDef tbldef = this._dbTarget.TableDefs[tableName];
      }
      catch {
        if (this._missingTables.Length > 0) this._missingTables.Append(", ");
        this._missingTables.Append(tableName);
      }

      // The check runs on the whole accumulated list. A table recorded missing in an earlier call
      // makes this call return false too, even if this table exists.
      if (!string.IsNullOrEmpty(this.MissingPrintTables)) {
        this._tablesValidated = false;
        return false;
      }
      else return true;
    }

    /// <summary>
    /// Prüft ob eine Tabelle mit einem Feld existiert
    /// </summary>
    public bool PrintTableFieldExists(string tableName, string fieldName) {
      if (string.IsNullOrEmpty(tableName)) throw new System.ArgumentNullException("tableName");
      if (string.IsNullOrEmpty(fieldName)) throw new System.ArgumentNullException("fieldName");
      if (this._missingFields == null) this._missingFields = new System.Text.StringBuilder();

      try {
        DAO.TableDef tbldef = this._dbTarget.TableDefs[tableName];
        // A missing table or a missing field both end up in the catch. Either case is recorded as
        // "table.field", for example "tblX.Betrag".
        DAO.Field dFld = tbldef.Fields[fieldName];
      }
      catch {
        if (this._missingFields.Length > 0) this._missingFields.Append(", ");
        this._missingFields.Append(string.Format("{0}.{1}", tableName, fieldName));
      }

      if (!string.IsNullOrEmpty(this.MissingPrintTableFields)) {
        this._tablesValidated = false;
        return false;
      }
      else return true;
    }

    public bool PrintByPrintAddIn(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg) {
      // Client property 40029 is read as a DruckModusAbf value. Its four modes give a fixed yes, a
      // fixed no, or a yes only for one Erfassungsart value.
      switch ((OfficeLine.Integration.abaEnum.DruckModusAbf)Renlarex.Core.Tools.ConversionHelper.ToInt16(man.PropertyManager.GetValue(40029))) {
        // AddIn wird entfernt
        case OfficeLine.Integration.abaEnum.DruckModusAbf.MitOhneSage100: return false;
        // Nur Sage100 Wareneingang
        case OfficeLine.Integration.abaEnum.DruckModusAbf.Sage100: if ((int)beleg.Erfassungsart == 4100) return true; break;
        // Nur Sage100 Lieferschein
        case OfficeLine.Integration.abaEnum.DruckModusAbf.Ohne: if ((int)beleg.Erfassungsart == 4000) return true; break;
        // AddIn und Sage100
        case OfficeLine.Integration.abaEnum.DruckModusAbf.MitSage100: return true;
      }
      // Reached for any other mode, or when the Erfassungsart does not match the mode's value.
      return false;
    }

    public void ClearPrintTableData(string tableName) {
      if (string.IsNullOrEmpty(tableName)) throw new System.ArgumentNullException("tableName");

      try {
        // Only rows whose ConnID matches this session's multi-user connection are deleted, so
        // other users' print data stays. Errors, such as a missing table, are swallowed.
        string wh = string.Format(" WHERE ConnID={0}", this._man.MultiUserServiceMain.ConnectionId);
        this._dbTarget.Execute(string.Format("DELETE FROM {0} {1}", tableName, wh), System.Type.Missing);
      }
      catch (System.Exception) {
      }
    }

    /// <summary>
    /// Gibt die nächste ID für einen neuen Druck zurück
    /// </summary>
    public int GetNextPrintMainIndex() { return GetNextPrintIndex("tblPrintMain", "ID"); }

    /// <summary>
    /// Gibt den nächst höheren Index für einen neuen Datensatz zurück
    /// </summary>
    /// <param name="tableName">Tabelle in der gesucht werden soll</param>
    /// <param name="columnName">Spalte in der der max Wert gesucht werden soll</param>
    public int GetNextPrintIndex(string tableName, string columnName) {
      string strSQL;
      DAO.Recordset dtaRecordset;
      int newIndex = 0;
      // The maximum is taken over this connection's rows only. Example: if the highest ID is 7,
      // the method returns 8. If no row comes back, newIndex stays 0 and the result is 1.
      strSQL = string.Format("SELECT MAX({0}) AS MaxID FROM {1} WHERE ConnId = {2}", columnName, tableName, this._man.MultiUserServiceMain.ConnectionId);
      dtaRecordset = this._dbTarget.OpenRecordset(strSQL, System.Type.Missing, System.Type.Missing, System.Type.Missing);

      if (!(dtaRecordset.BOF || dtaRecordset.EOF)) {
        newIndex = Renlarex.Core.Tools.ConversionHelper.ToInt32(dtaRecordset.Fields["MaxID"].Value);
      }
      newIndex = (newIndex + 1);
      dtaRecordset.Close();
      return newIndex;
    }

    /// <summary>
    /// Gibt den letzen Wert für eine ID zurück (z.B. notwendig für TemporaryBelegDruck)
    /// </summary>
    public int GetMaxPrintIndex(int printPosType) {
      // Returns the current maximum with no +1, for reading back the last ID written.
      System.Text.StringBuilder strSQL = new System.Text.StringBuilder();
      DAO.Recordset dtaRecordset;
      int newIndex = 0;

      strSQL.AppendFormat("SELECT MAX({0}) AS MaxID FROM {1} WHERE ConnId = {2}", "ID", "tblPrintMain", this._man.MultiUserServiceMain.ConnectionId);

      // A printPosType of 0 or less adds no filter, so the maximum covers every position type of
      // the connection.
      if (printPosType > 0) strSQL.AppendFormat(" AND PrintPosType = {0}", printPosType);

      dtaRecordset = this._dbTarget.OpenRecordset(strSQL.ToString(), System.Type.Missing, System.Type.Missing, System.Type.Missing);

      if (!(dtaRecordset.BOF || dtaRecordset.EOF)) {
        newIndex = Renlarex.Core.Tools.ConversionHelper.ToInt32(dtaRecordset.Fields["MaxID"].Value);
      }

      dtaRecordset.Close();
      return newIndex;
    }

    /// <summary>
    /// Prüft ob ein Datensatz vorhanden ist
    /// </summary>
    public bool RowExists(string tableName, string clause) {
      string strSQL;
      DAO.Recordset dtaRecordset;
      bool rowExists = false;
      // The clause text is placed directly after "ConnId =", so the caller supplies the comparison
      // value and any further conditions.
      strSQL = string.Format("SELECT 1 FROM {0} WHERE ConnId = {1}", tableName, clause);
      dtaRecordset = this._dbTarget.OpenRecordset(strSQL, System.Type.Missing, System.Type.Missing, System.Type.Missing);

      //Ein Datensatz ist vorhanden
      if (!(dtaRecordset.BOF || dtaRecordset.EOF)) rowExists = true;

      dtaRecordset.Close();
      return rowExists;
    }
    #endregion

    public void Dispose() {
      this.Dispose(true);
      System.GC.SuppressFinalize(this);
    }
    /// <summary>
    /// Standard dispose pattern. Repeat calls return early. Only the two references are dropped,
    /// and the DAO database itself is not closed here.
    /// </summary>
    protected virtual void Dispose(bool disposing) {
      if (this._disposed) return;
      if (disposing) {
        if (this._dbTarget != null) this._dbTarget = null;
        if (this._man != null) this._man = null;
      }
      this._disposed = true;
    }
  }
}
