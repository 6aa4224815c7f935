/*
 * Reads and writes a company's label-printing settings through the ERP device of one Mandant.
 * GetItem runs plain SQL readers over the ELBELORMandanten property rows, the purchase and sales
 * document type tables and the stock movement type table, and fills one GrundlagenItem with child
 * sets. Each record gets a Base64-encoded key, a fresh Uuid and a Base64-encoded version stamp
 * taken from the row timestamp. Update takes that item back and runs four steps in a fixed order:
 * company properties, purchase types, sales types, stock movement types. Each step turns records
 * into Dapper update commands built by SqlBuilder and runs them on the device connection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Dapper;
using belnetor.Shared.Data;
using MandantPropertyItem = belnetor.Sage100.Wawi.Etikettierung.Entities.MandantPropertyItem;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData
{
    /// <summary>
    /// Loads and saves the label-printing settings of one company: the property rows 250200300 to
    /// 250200399 in ELBELORMandanten, the label flags of the purchase and sales document types, and the
    /// flags of the stock movement types. Each set is read with a version stamp and written back
    /// inside a transaction.
    /// </summary>
    public class GrundlagenManager
    {
        /// <summary>
        /// Source of the company id, the database connection and transaction, the entity lists and
        /// the property manager; every read and write in this class goes through it.
        /// </summary>
        private Renlarex.OfficeLine.Engine.Mandant _mandant;
        /// <summary>
        /// Collects exceptions raised in GetItem before they are rethrown to the caller.
        /// </summary>
        private ApplicationStateInfo _errors;
        /// <summary>
        /// Purchase document types read through the entity layer when the manager is built; the
        /// sales and stock movement lists below are filled the same way.
        /// </summary>
        private EKBelegartenSet _ekBelegarten;
        private VKBelegartenSet _vkBelegarten;
        private LagerbewegungsartenSet _lagerbewegungsarten;

        /// <summary>
        /// Reads the three type lists right away, so building a manager already queries the
        /// database and fails at construction if the device cannot deliver them.
        /// </summary>
        public GrundlagenManager(Renlarex.OfficeLine.Engine.Mandant mandant) 
        {
            _mandant = mandant;
            _errors = new ApplicationStateInfo();

            // Laden der Belegarteninfo
            _ekBelegarten = _mandant.MainDevice.Entities.EKBelegarten.GetList(true);
            _vkBelegarten = _mandant.MainDevice.Entities.VKBelegarten.GetList(true);
            _lagerbewegungsarten = _mandant.MainDevice.Entities.Lagerbewegungsarten.GetList(true);
        }

        /// <summary>
        /// Builds the full settings item in three passes: the property rows, then the purchase and
        /// sales document types, then the stock movement types. Any exception is recorded in
        /// _errors and rethrown unchanged, so callers still see the original stack trace.
        /// </summary>
        public GrundlagenItem GetItem()
        {
            try
            {
                var item = new GrundlagenItem();

                // Get Eigenschaften
                string sql = "SELECT Eigenschaft, Wert, CAST([Timestamp] AS Money) AS Versionstamp" +
                             " FROM ELBELORMandanten WITH(READUNCOMMITTED) WHERE Mandant = @Mandant" +
                             " AND ELBELORMandanten.Eigenschaft >= 250200300 AND ELBELORMandanten.Eigenschaft <= 250200399" +
                             " AND ELBELORMandanten.PartnerId = '*'";
                // The company id is passed as a typed parameter rather than put into the SQL text;
                // the filter PartnerId = '*' limits the read to rows that do not belong to a
                // single partner.
                IGenericCommand cmd = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sql);
                cmd.AppendInParameter("Mandant", typeof(int), _mandant.Id);

                using (IGenericReader reader = cmd.ExecuteReader())
                {
                    // With no property rows the item still gets its company, description, key and
                    // a stamp built from the text "0", so a first save has a stamp to send back.
                    if (!reader.HasRows)
                    {
                        item.Mandant = _mandant.Id;
                        item.MandantBezeichnung = _mandant.PropertyManager.PropertiesAllUsers.MandantBezeichnung;
                        item.KeyValue = _mandant.Id.ToString().Base64Encode();
                        item.UuidValue = Guid.NewGuid().ToString();
                        item.VersionStamp = string.Format("{0}", 0).Base64Encode();
                    }

                    // Each row sets only the one field that matches its property number; numbers
                    // in the range without a case, such as 250200300 or 250200315, are read but
                    // ignored.
                    while (reader.Read())
                    {
                        item.Mandant = _mandant.Id;
                        item.MandantBezeichnung = _mandant.PropertyManager.PropertiesAllUsers.MandantBezeichnung;

                        // The property number picks the field, and the Wert column is read as text
                        // or converted with ConversionHelper.ToInt32 depending on that field's
                        // type. For example, a row with Eigenschaft 250200305 sets
                        // EtikettendruckSofort from its Wert.
                        switch (reader.GetInt32("Eigenschaft"))
                        {
                            case 250200301: item.EANLandeskennzahl = reader.GetString("Wert"); break;
                            case 250200302: item.ILNBetriebsnummer = reader.GetString("Wert"); break;
                            case 250200303: item.KundeVKPreis = reader.GetString("Wert"); break;
                            case 250200304: item.ReportPrinterDefinition = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200305: item.EtikettendruckSofort = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200314: item.FreieChargeneingabe = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200309: item.EtikettenOhneNachfrageEK = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200308: item.EtikettenanzahlAenderbarEK = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200319: item.ChargeSerienNrBeruecksichtigenEK = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200318: item.HerstellerRFIDReader = reader.GetString("Wert"); break;
                            case 250200316: item.AnschlussRFIDReader = reader.GetString("Wert"); break;
                            case 250200317: item.RS232Port = reader.GetString("Wert"); break;
                            case 250200310: item.EtikettenOhneNachfrageVK = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200307: item.EtikettenanzahlAenderbarVK = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200320: item.ChargeSerienNrBeruecksichtigenVK = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200306: item.PreiseAusVKBeleg = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200325: item.HandelsstuecklistenAufloesen = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200311: item.EtikettenOhneNachfrageLager = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200312: item.EtikettenanzahlAenderbarLager = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200321: item.ChargeSerienNrBeruecksichtigenLager = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200322: item.EtikettenOhneNachfragePPS = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200323: item.EtikettenanzahlAenderbarPPS = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200327: item.EtikettendruckModusPPS = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200328: item.EtikettendruckFertigmeldungPPS = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200313: item.EANNummerEntsprichtRVBEAN = reader.GetString("Wert"); break;
                            case 250200324: item.EtikettenPalAssi = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                            case 250200326: item.ErwEanNummernSucheArtikelsuche = ConversionHelper.ToInt32(reader.GetValue("Wert")); break;
                        }

                        // Overwritten on every row, so the item ends up with the stamp of the last
                        // row the reader returns; the query has no ORDER BY, so which row that is
                        // depends on the database.
                        item.VersionStamp = reader.GetDecimal("Versionstamp").ToString().Base64Encode();
                    }

                    // These four assignments run after the loop whether or not rows were found, so
                    // the Uuid created in the no-rows branch is always replaced here, and the key
                    // is always the Base64-encoded company id.
                    item.HinweisText = "Geladen";
                    item.UuidValue = Guid.NewGuid().ToString();
                    item.Mandant = _mandant.Id;
                    item.KeyValue = _mandant.Id.ToString().Base64Encode();
                }

                // Get Belegarten
                LoadSubItemBelegarten(item, Erfassungsart.EK);
                LoadSubItemBelegarten(item, Erfassungsart.VK);

                // Get Lagerbewegungsarten
                LoadSubItemLagerbewegungsarten(item);

                return item;
            }
            catch (Exception ex)
            {
                // The exception is only stored here; rethrowing with a bare throw keeps the
                // original stack trace.
                _errors.AppendException(ex);
                throw;
            }
        }

        /// <summary>
        /// Loads one document type table into BelegartenEK or BelegartenVK, choosing the table by
        /// erfassungsart. Each row becomes one sub-item whose key is the Base64-encoded Kennzeichen
        /// and whose stamp comes from the row timestamp cast to Money.
        /// </summary>
        internal void LoadSubItemBelegarten(GrundlagenItem item, Erfassungsart erfassungsart)
        {
            GrundlagenBelegartenItem subItem = new GrundlagenBelegartenItem();

            string sql = string.Empty;

            // The two queries differ only in the table name; both return the same columns, so the
            // row mapping below works for either.
            if (erfassungsart == Erfassungsart.EK)
                sql = "SELECT Kennzeichen, Bezeichnung, USER_MitEtikettierung, USER_MitEtikettierungRFID, USER_MitPostetikett, CAST([Timestamp] AS Money) AS Versionstamp" +
                       " FROM KHKEKBelegarten WITH(READUNCOMMITTED)";
            else if (erfassungsart == Erfassungsart.VK)
                sql = "SELECT Kennzeichen, Bezeichnung, USER_MitEtikettierung, USER_MitEtikettierungRFID, USER_MitPostetikett, CAST([Timestamp] AS Money) AS Versionstamp" +
                       " FROM KHKVKBelegarten WITH(READUNCOMMITTED)";

            using (IGenericReader reader = _mandant.MainDevice.GenericConnection.ExecuteReader(sql))
            {
                // The target set is created before the first row is read, so an empty table leaves
                // an empty set, not null, and a second call replaces the set instead of adding to
                // it.
                if(erfassungsart == Erfassungsart.EK) item.BelegartenEK = new DataContainerSet<GrundlagenBelegartenItem>();
                else if(erfassungsart == Erfassungsart.VK) item.BelegartenVK = new DataContainerSet<GrundlagenBelegartenItem>();

                while (reader.Read())
                {
                    // A new object for every row, so each entry added to the set is a separate
                    // instance.
                    subItem = new GrundlagenBelegartenItem();

                    subItem.Mandant = _mandant.Id;

                    subItem.Kennzeichen = reader.GetString("Kennzeichen");
                    subItem.Bezeichnung = reader.GetString("Bezeichnung");
                    subItem.MitEtikettierung = reader.GetInt16("USER_MitEtikettierung");
                    subItem.MitEtikettierungRFID = reader.GetInt16("USER_MitEtikettierungRFID");
                    subItem.MitPostetikett = reader.GetInt16("USER_MitPostetikett");

                    // The key is the Kennzeichen alone, which is also the column the update's
                    // WHERE clause matches on, so it must identify a document type within its
                    // table.
                    subItem.KeyValue = string.Format("{0}", subItem.Kennzeichen).Base64Encode();
                    subItem.UuidValue = Guid.NewGuid().ToString();
                    // The timestamp arrives as a decimal because of the CAST to Money; it is
                    // turned into text and then Base64-encoded, in the same form as the company
                    // property stamp.
                    subItem.VersionStamp = ConversionHelper.ToString(reader.GetDecimal("Versionstamp")).Base64Encode();

                    if (erfassungsart == Erfassungsart.EK) item.BelegartenEK.Add(subItem);
                    else if (erfassungsart == Erfassungsart.VK) item.BelegartenVK.Add(subItem);
                }
            }
        }

        /// <summary>
        /// Same pattern as LoadSubItemBelegarten, but for ELBELORLagerbewegungsarten, which has no
        /// postal-label column; the key here is the Bewegungsart.
        /// </summary>
        internal void LoadSubItemLagerbewegungsarten(GrundlagenItem item)
        {
            GrundlagenLagerbewegungsartenItem subItem = new GrundlagenLagerbewegungsartenItem();

            string sql = "SELECT Bewegungsart, Bezeichnung, USER_MitEtikettierung, USER_MitEtikettierungRFID, CAST([Timestamp] AS Money) AS Versionstamp" +
                       " FROM ELBELORLagerbewegungsarten WITH(READUNCOMMITTED)";

            using (IGenericReader reader = _mandant.MainDevice.GenericConnection.ExecuteReader(sql))
            {
                // Replaced on every call and created before reading, so an empty table yields an
                // empty set.
                item.Lagerbewegungsarten = new DataContainerSet<GrundlagenLagerbewegungsartenItem>();  

                while (reader.Read())
                {
                    subItem = new GrundlagenLagerbewegungsartenItem();

                    subItem.Mandant = _mandant.Id;

                    subItem.Bewegungsart = reader.GetString("Bewegungsart");
                    subItem.Bezeichnung = reader.GetString("Bezeichnung");
                    subItem.MitEtikettierung = reader.GetInt16("USER_MitEtikettierung");
                    subItem.MitEtikettierungRFID = reader.GetInt16("USER_MitEtikettierungRFID");

                    // Bewegungsart is both the key and the column UpdateLagerbewegungsarten
                    // matches on.
                    subItem.KeyValue = string.Format("{0}", subItem.Bewegungsart).Base64Encode();
                    subItem.UuidValue = Guid.NewGuid().ToString();
                    subItem.VersionStamp = ConversionHelper.ToString(reader.GetDecimal("Versionstamp")).Base64Encode();

                    item.Lagerbewegungsarten.Add(subItem);
                }
            }
        }

        /// <summary>
        /// Returns a new, empty item with only its type's default values; nothing is read from the
        /// database.
        /// </summary>
        public GrundlagenItem GetTemplate()
        {
            var item = new GrundlagenItem();

            return item;
        }

        /// <summary>
        /// Writes the four parts of the item in a fixed order and returns the item passed back by
        /// the last step. If a step throws, the error is logged and rethrown and the later steps do
        /// not run.
        /// </summary>
        public GrundlagenItem Update(GrundlagenItem grundlagenItem)
        {
            // Connection and transaction both come from the device; each step starts and commits
            // its own transaction only when this transaction is null.
            var conn = _mandant.MainDevice.RealConnection();
            var trans = _mandant.MainDevice.RealTransaction();

            try
            {
                // When the device supplies a transaction, none of the steps commit or roll it
                // back, so ending it is left to whoever owns it.
                grundlagenItem = UpdateMandantProperties(conn, trans, grundlagenItem);
                grundlagenItem = UpdateEKBelegarten(conn, trans, grundlagenItem);
                grundlagenItem = UpdateVKBelegarten(conn, trans, grundlagenItem);
                grundlagenItem = UpdateLagerbewegungsarten(conn, trans, grundlagenItem);
            }
            catch (Exception e)
            {
                // Logged here and rethrown so the caller still gets the original exception.
                TraceLog.LogException(e);
                throw;
            }

            return grundlagenItem;
        }

        /// <summary>
        /// Updates the existing ELBELORMandanten rows in the 250200300 to 250200399 range from the
        /// item. It never inserts rows: a property with no existing row is logged and skipped. All
        /// commands are built first and run afterwards, in one transaction.
        /// </summary>
        private GrundlagenItem UpdateMandantProperties(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, GrundlagenItem grundlagenItem)
        {
            // Update-WHERE Klausel
            string whereClause = "Mandant = @Mandant AND Eigenschaft = @Eigenschaft";
            List<CommandDefinition> listCommDef = new List<CommandDefinition>();

            bool transLocal = false;
            // Loaded before any write, as the list of properties that already have rows for this
            // company; it is only used for the Exists check below.
            List<Renlarex.OfficeLine.Data.Entities.Main.MandantenItem> lstMandanten = _mandant.MainDevice.Entities.Mandanten.GetList(_mandant.Id).Where(p => (p.Eigenschaft >= 250200300 && p.Eigenschaft <= 250200399)).ToList();

            try
            {
                // Only a transaction started here is committed, rolled back or disposed by this
                // method; transLocal records that ownership.
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    transLocal = true;
                }

                // DataContainer Item für den Update vorbereiten prüfen
                List<MandantPropertyItem> listMandantenItem = PrepareUpdate(grundlagenItem);

                // Keeps the order of PrepareUpdate's list and adds at most one command per
                // property.
                foreach (MandantPropertyItem manPropItem in listMandantenItem)
                {
                    // Prüfen, ob ID in ELBELORMandanten schon vorhanden ist, wenn nicht, mit Warning überspringen!
                    if (!lstMandanten.Exists(p => p.Eigenschaft == manPropItem.Eigenschaft))
                    {
                        // A skipped property does not stop the save; the others are still written.
                        TraceLog.LogWarning(string.Format("Eigenschaft {0}", manPropItem.Eigenschaft));
                        continue;
                    }

                    // Parameters der Items holen - als List zurück, da evtl. auch mehre DynamicParameters per Nameskonvention anzulegen sind (Bsp: Userdaten)
                    List<DynamicParameters> listDynPar = GetDynamicParameters(manPropItem);

                    // Dapper runs the command once for each DynamicParameters entry in the list,
                    // so a list of one gives one UPDATE; an empty list would add no command at
                    // all.
                    if (listDynPar.Count > 0)
                        listCommDef.Add(new CommandDefinition(SqlBuilder.GetSqlUpdateString(manPropItem, "ELBELORMandanten", whereClause), listDynPar, trans, flags: CommandFlags.Buffered));
                }

                // Runs only after every command has been built, so an error while building leaves
                // the database untouched; an error in one Execute stops the commands after it.
                listCommDef.ForEach(c => conn.Execute(c));

                // transLocal is cleared only after Commit returns. If Commit throws, it is still
                // true and the finally block rolls back and disposes the transaction.
                if (transLocal)
                {
                    trans.Commit();
                    trans.Dispose();
                }
                // Clearing the flag here tells the finally block that there is nothing left to
                // roll back, either because the commit succeeded or because the transaction was
                // not owned here.
                transLocal = false;
            }
            finally
            {
                // Reached with transLocal true only when an exception left a local transaction
                // open; the nested finally disposes it even if Rollback throws.
                if (transLocal)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                    transLocal = false;
                }

                // Runs whether or not the update succeeded, so the company-level property state is
                // reset after every attempt.
                _mandant.PropertyManager.Reset(Renlarex.OfficeLine.Engine.StatusBinding.Mandant);
            }

            return grundlagenItem;
        }

        /// <summary>
        /// Writes the purchase document type flags using the same transaction pattern as
        /// UpdateMandantProperties, with commands from GetUpdateBelegarten for EK. Unlike the
        /// property update, it has no check for existing rows; a Kennzeichen with no row simply
        /// updates nothing.
        /// </summary>
        private GrundlagenItem UpdateEKBelegarten(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, GrundlagenItem grundlagenItem)
        {
            bool transLocal = false;

            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    transLocal = true;
                }

                // Update der Belegarten
                List<CommandDefinition> listCommDef = GetUpdateBelegarten(conn, trans, grundlagenItem, Erfassungsart.EK);

                // Every command runs inside the same transaction, so a local transaction is
                // committed as a whole or rolled back in the finally block.
                listCommDef.ForEach(c => conn.Execute(c));

                if (transLocal)
                {
                    trans.Commit();
                    trans.Dispose();
                }
                transLocal = false;
            }
            finally
            {
                if (transLocal)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                    transLocal = false;
                }
            }

            return grundlagenItem;
        }

        /// <summary>
        /// Same as UpdateEKBelegarten, but for the sales document types in BelegartenVK.
        /// </summary>
        private GrundlagenItem UpdateVKBelegarten(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, GrundlagenItem grundlagenItem)
        {
            bool transLocal = false;

            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    transLocal = true;
                }

                // Update der Belegarten
                List<CommandDefinition> listCommDef = GetUpdateBelegarten(conn, trans, grundlagenItem, Erfassungsart.VK);

                listCommDef.ForEach(c => conn.Execute(c));

                if (transLocal)
                {
                    trans.Commit();
                    trans.Dispose();
                }
                transLocal = false;
            }
            finally
            {
                if (transLocal)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                    transLocal = false;
                }
            }

            return grundlagenItem;
        }

        /// <summary>
        /// Writes the stock movement type flags with the same transaction pattern, using the
        /// commands from GetUpdateLagerbewegungsarten.
        /// </summary>
        private GrundlagenItem UpdateLagerbewegungsarten(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, GrundlagenItem grundlagenItem)
        {
            bool transLocal = false;

            try
            {
                if (trans == null)
                {
                    trans = conn.BeginTransaction();
                    transLocal = true;
                }

                // Update der Lagerbewegungsarten
                List<CommandDefinition> listCommDef = GetUpdateLagerbewegungsarten(conn, trans, grundlagenItem);

                // With an empty Lagerbewegungsarten set the list is empty and nothing runs, but a
                // local transaction is still started and committed.
                listCommDef.ForEach(c => conn.Execute(c));

                if (transLocal)
                {
                    trans.Commit();
                    trans.Dispose();
                }
                transLocal = false;
            }
            finally
            {
                if (transLocal)
                {
                    try
                    {
                        trans.Rollback();
                    }
                    finally
                    {
                        trans.Dispose();
                    }
                    transLocal = false;
                }
            }

            return grundlagenItem;
        }

        /// <summary>
        /// Wraps the single parameter set of a property in a list, the form the CommandDefinition
        /// in UpdateMandantProperties expects.
        /// </summary>
        private List<DynamicParameters> GetDynamicParameters(MandantPropertyItem item)
        {
            var list = new List<DynamicParameters>();

            // Mandant and Jahr are cast to int to match the Int32 parameters. The update's WHERE
            // clause uses only @Mandant and @Eigenschaft, so whether Jahr and PartnerId are
            // written depends on the statement SqlBuilder produces.
            list.Add(FillParameter((int)item.Mandant, item.Eigenschaft, item.Wert, (int)item.Jahr, item.PartnerId));

            return list;
        }

        /// <summary>
        /// Parameter names must match the placeholders in the SQL from SqlBuilder and in the WHERE
        /// clause, because Dapper binds by name.
        /// </summary>
        private DynamicParameters FillParameter(int manId, int eigenschaft, string wert, int jahr, string partnerId)
        {
            var parameters = new DynamicParameters();

            parameters.Add("@Mandant", manId, System.Data.DbType.Int32, System.Data.ParameterDirection.Input);

            parameters.Add("@Eigenschaft", eigenschaft, System.Data.DbType.Int32, System.Data.ParameterDirection.Input);
            parameters.Add("@Wert", wert, System.Data.DbType.String, System.Data.ParameterDirection.Input);
            parameters.Add("@Jahr", jahr, System.Data.DbType.Int32, System.Data.ParameterDirection.Input);
            parameters.Add("@PartnerId", partnerId, System.Data.DbType.String, System.Data.ParameterDirection.Input);

            return parameters;
        }

        /// <summary>
        /// Turns the item's fields into property rows, one per property number, with Wert always as
        /// text. Text fields are sent only when they are not null or blank, so a blank field leaves
        /// the stored value as it is.
        /// </summary>
        private List<MandantPropertyItem> PrepareUpdate(GrundlagenItem item)
        {
            // Liste der aufzubereitenden Benutzerdaten
            List<MandantPropertyItem> listMandantenItem = new List<MandantPropertyItem>();

            // Für jeden möglichen Userdatenwert prüfen, ob Änderungen vorhanden sind.
            // Nur Werte ändern, die in der Json Datei auch vorhanden sind
            if (!string.IsNullOrWhiteSpace(item.EANLandeskennzahl))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200301, Wert = ConversionHelper.ToString(item.EANLandeskennzahl) });

            if (!string.IsNullOrWhiteSpace(item.ILNBetriebsnummer))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200302, Wert = ConversionHelper.ToString(item.ILNBetriebsnummer) });

            // KundeVKPreis is the only text field without a blank check, so it is always sent; an
            // empty or null value is written through ConversionHelper.ToString.
            listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200303, Wert = ConversionHelper.ToString(item.KundeVKPreis) });

            // For numeric fields the check tests the value's text. A null nullable number turns
            // into an empty string and is skipped, while any actual number, including 0, gives
            // text such as "0" and is written.
            if (!string.IsNullOrWhiteSpace(item.ReportPrinterDefinition.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200304, Wert = ConversionHelper.ToString(item.ReportPrinterDefinition) });

            if (!string.IsNullOrWhiteSpace(item.EtikettendruckSofort.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200305, Wert = ConversionHelper.ToString(item.EtikettendruckSofort) });

            if (!string.IsNullOrWhiteSpace(item.FreieChargeneingabe.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200314, Wert = ConversionHelper.ToString(item.FreieChargeneingabe) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenOhneNachfrageEK.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200309, Wert = ConversionHelper.ToString(item.EtikettenOhneNachfrageEK) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenanzahlAenderbarEK.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200308, Wert = ConversionHelper.ToString(item.EtikettenanzahlAenderbarEK) });

            if (!string.IsNullOrWhiteSpace(item.ChargeSerienNrBeruecksichtigenEK.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200319, Wert = ConversionHelper.ToString(item.ChargeSerienNrBeruecksichtigenEK) });

            if (!string.IsNullOrWhiteSpace(item.HerstellerRFIDReader))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200318, Wert = ConversionHelper.ToString(item.HerstellerRFIDReader) });

            if (!string.IsNullOrWhiteSpace(item.AnschlussRFIDReader))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200316, Wert = ConversionHelper.ToString(item.AnschlussRFIDReader) });

            if (!string.IsNullOrWhiteSpace(item.RS232Port))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200317, Wert = ConversionHelper.ToString(item.RS232Port) });

            if (!string.IsNullOrWhiteSpace(item.PreiseAusVKBeleg.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200306, Wert = ConversionHelper.ToString(item.PreiseAusVKBeleg) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenOhneNachfrageVK.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200310, Wert = ConversionHelper.ToString(item.EtikettenOhneNachfrageVK) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenanzahlAenderbarVK.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200307, Wert = ConversionHelper.ToString(item.EtikettenanzahlAenderbarVK) });

            if (!string.IsNullOrWhiteSpace(item.ChargeSerienNrBeruecksichtigenVK.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200320, Wert = ConversionHelper.ToString(item.ChargeSerienNrBeruecksichtigenVK) });

            if (!string.IsNullOrWhiteSpace(item.HandelsstuecklistenAufloesen.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200325, Wert = ConversionHelper.ToString(item.HandelsstuecklistenAufloesen) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenOhneNachfrageLager.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200311, Wert = ConversionHelper.ToString(item.EtikettenOhneNachfrageLager) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenanzahlAenderbarLager.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200312, Wert = ConversionHelper.ToString(item.EtikettenanzahlAenderbarLager) });

            if (!string.IsNullOrWhiteSpace(item.ChargeSerienNrBeruecksichtigenLager.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200321, Wert = ConversionHelper.ToString(item.ChargeSerienNrBeruecksichtigenLager) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenOhneNachfragePPS.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200322, Wert = ConversionHelper.ToString(item.EtikettenOhneNachfragePPS) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenanzahlAenderbarPPS.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200323, Wert = ConversionHelper.ToString(item.EtikettenanzahlAenderbarPPS) });

            if (!string.IsNullOrWhiteSpace(item.EtikettendruckModusPPS.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200327, Wert = ConversionHelper.ToString(item.EtikettendruckModusPPS) });

            if (!string.IsNullOrWhiteSpace(item.EtikettendruckFertigmeldungPPS.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200328, Wert = ConversionHelper.ToString(item.EtikettendruckFertigmeldungPPS) });

            if (!string.IsNullOrWhiteSpace(item.EANNummerEntsprichtRVBEAN))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200313, Wert = ConversionHelper.ToString(item.EANNummerEntsprichtRVBEAN) });

            if (!string.IsNullOrWhiteSpace(item.EtikettenPalAssi.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200324, Wert = ConversionHelper.ToString(item.EtikettenPalAssi) });

            if (!string.IsNullOrWhiteSpace(item.ErwEanNummernSucheArtikelsuche.ToString()))
                listMandantenItem.Add(new MandantPropertyItem { Mandant = item.Mandant, Eigenschaft = 250200326, Wert = ConversionHelper.ToString(item.ErwEanNummernSucheArtikelsuche) });

            return listMandantenItem;
        }

        /// <summary>
        /// Builds one UPDATE per document type in BelegartenEK or BelegartenVK, matched by
        /// Kennzeichen. The chosen set must not be null; GetItem always creates it. Each item's
        /// short flags are mapped onto a BelegartItem with ConversionHelper.ToDBBoolean.
        /// </summary>
        private List<CommandDefinition> GetUpdateBelegarten(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, GrundlagenItem item, Erfassungsart erfassungsart)
        {
            // Update-WHERE Klausel
            string whereClause = "Kennzeichen = @Kennzeichen";
            List<CommandDefinition> listCommDef = new List<CommandDefinition>();

            // The EK and VK branches differ only in the source set and the table name; any other
            // erfassungsart returns an empty list.
            if (erfassungsart == Erfassungsart.EK)
            {
                // Prüfe alle Belegarten
                foreach (GrundlagenBelegartenItem grundBelegItem in item.BelegartenEK)
                {
                    // Bezeichnung is copied along and bound as a parameter, so whether it is also
                    // written depends on the columns SqlBuilder includes for BelegartItem.
                    BelegartItem belItem = new BelegartItem
                    {
                        Kennzeichen = grundBelegItem.Kennzeichen,
                        Bezeichnung = grundBelegItem.Bezeichnung,
                        USER_MitEtikettierung = ConversionHelper.ToDBBoolean(grundBelegItem.MitEtikettierung),
                        USER_MitEtikettierungRFID = ConversionHelper.ToDBBoolean(grundBelegItem.MitEtikettierungRFID),
                        USER_MitPostEtikett = ConversionHelper.ToDBBoolean(grundBelegItem.MitPostetikett)
                    };

                    // Parameters der Items holen - als List zurück, da evtl. auch mehre DynamicParameters per Nameskonvention anzulegen sind (Bsp: Userdaten)
                    List<DynamicParameters> listDynPar = GetDynamicParameters(belItem);

                    // Every BelegartItem yields exactly one parameter set, so this check always
                    // passes and each document type adds one command.
                    if (listDynPar.Count > 0)
                        listCommDef.Add(new CommandDefinition(SqlBuilder.GetSqlUpdateString(belItem, "KHKEKBelegarten", whereClause), listDynPar, trans, flags: CommandFlags.Buffered));
                }
            }
            else if (erfassungsart == Erfassungsart.VK)
            {
                // Prüfe alle Belegarten
                foreach (GrundlagenBelegartenItem grundBelegItem in item.BelegartenVK)
                {
                    BelegartItem belItem = new BelegartItem
                    {
                        Kennzeichen = grundBelegItem.Kennzeichen,
                        Bezeichnung = grundBelegItem.Bezeichnung,
                        USER_MitEtikettierung = ConversionHelper.ToDBBoolean(grundBelegItem.MitEtikettierung),
                        USER_MitEtikettierungRFID = ConversionHelper.ToDBBoolean(grundBelegItem.MitEtikettierungRFID),
                        USER_MitPostEtikett = ConversionHelper.ToDBBoolean(grundBelegItem.MitPostetikett)
                    };

                    // Parameters der Items holen - als List zurück, da evtl. auch mehre DynamicParameters per Nameskonvention anzulegen sind (Bsp: Userdaten)
                    List<DynamicParameters> listDynPar = GetDynamicParameters(belItem);

                    if (listDynPar.Count > 0)
                        listCommDef.Add(new CommandDefinition(SqlBuilder.GetSqlUpdateString(belItem, "KHKVKBelegarten", whereClause), listDynPar, trans, flags: CommandFlags.Buffered));
                }
            }

            return listCommDef;
        }

        /// <summary>
        /// Builds one UPDATE per stock movement type, matched by Bewegungsart. It reads
        /// item.Lagerbewegungsarten, which GetItem always creates; the conn parameter is not used.
        /// </summary>
        private List<CommandDefinition> GetUpdateLagerbewegungsarten(System.Data.IDbConnection conn, System.Data.IDbTransaction trans, GrundlagenItem item)
        {
            // Update-WHERE Klausel
            string whereClause = "Bewegungsart = @Bewegungsart";
            List<CommandDefinition> listCommDef = new List<CommandDefinition>();

            // Prüfe alle Lagerbewegungsarten
            foreach (GrundlagenLagerbewegungsartenItem grundLagerItem in item.Lagerbewegungsarten)
            {
                // Only the two label flags are converted; there is no postal-label flag for
                // movement types.
                LagerbewegungsartItem lagerItem = new LagerbewegungsartItem
                {
                    Bewegungsart = grundLagerItem.Bewegungsart,
                    Bezeichnung = grundLagerItem.Bezeichnung,
                    USER_MitEtikettierung = ConversionHelper.ToDBBoolean(grundLagerItem.MitEtikettierung),
                    USER_MitEtikettierungRFID = ConversionHelper.ToDBBoolean(grundLagerItem.MitEtikettierungRFID)
                };

                // Parameters der Items holen - als List zurück, da evtl. auch mehre DynamicParameters per Nameskonvention anzulegen sind (Bsp: Userdaten)
                List<DynamicParameters> listDynPar = GetDynamicParameters(lagerItem);

                // As for the document types, each item gives one parameter set and so one command.
                if (listDynPar.Count > 0)
                    listCommDef.Add(new CommandDefinition(SqlBuilder.GetSqlUpdateString(lagerItem, "ELBELORLagerbewegungsarten", whereClause), listDynPar, trans, flags: CommandFlags.Buffered));
            }
 
            return listCommDef;
        }

        private List<DynamicParameters> GetDynamicParameters(BelegartItem item)
        {
            var list = new List<DynamicParameters>();

            list.Add(FillParameter(item.Kennzeichen, item.Bezeichnung, item.USER_MitEtikettierung, item.USER_MitEtikettierungRFID, item.USER_MitPostEtikett));

            return list;
        }

        private List<DynamicParameters> GetDynamicParameters(LagerbewegungsartItem item)
        {
            var list = new List<DynamicParameters>();

            list.Add(FillParameter(item.Bewegungsart, item.Bezeichnung, item.USER_MitEtikettierung, item.USER_MitEtikettierungRFID));

            return list;
        }

        private DynamicParameters FillParameter(string kennzeichen, string bezeichnung, 
            short mitEtikettierung, short mitEtiettierungRFID, short mitPostEtikett)
        {
            var parameters = new DynamicParameters();

            parameters.Add("@Kennzeichen", kennzeichen, System.Data.DbType.String, System.Data.ParameterDirection.Input);
            parameters.Add("@Bezeichnung", bezeichnung, System.Data.DbType.String, System.Data.ParameterDirection.Input);

            parameters.Add("@USER_MitEtikettierung", mitEtikettierung, System.Data.DbType.Int16, System.Data.ParameterDirection.Input);
            parameters.Add("@USER_MitEtikettierungRFID", mitEtiettierungRFID, System.Data.DbType.Int16, System.Data.ParameterDirection.Input);
            parameters.Add("@USER_MitPostEtikett", mitPostEtikett, System.Data.DbType.Int16, System.Data.ParameterDirection.Input);

            return parameters;
        }

        private DynamicParameters FillParameter(string bewegungsart, string bezeichnung, 
            short mitEtikettierung, short mitEtiettierungRFID)
        {
            var parameters = new DynamicParameters();

            parameters.Add("@Bewegungsart", bewegungsart, System.Data.DbType.String, System.Data.ParameterDirection.Input);
            parameters.Add("@Bezeichnung", bezeichnung, System.Data.DbType.String, System.Data.ParameterDirection.Input);

            parameters.Add("@USER_MitEtikettierung", mitEtikettierung, System.Data.DbType.Int16, System.Data.ParameterDirection.Input);
            parameters.Add("@USER_MitEtikettierungRFID", mitEtiettierungRFID, System.Data.DbType.Int16, System.Data.ParameterDirection.Input);

            return parameters;
        }
    }
}
