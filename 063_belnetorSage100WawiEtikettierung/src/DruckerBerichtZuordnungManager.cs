/*
 * Reads, writes and deletes a user's report-and-printer assignments for label printing in the
 * USysabaUser table, which holds one row per processing mode (Bearbeitungsart) for each Mandant
 * and user name. GetItem folds a user's rows into one DruckerBerichtZuordnungItem, and Update
 * splits such an item back into one row per mode through PrepareUpdate and upserts them inside a
 * transaction. Delete removes all of a user's rows at once. Every database call goes through the
 * mandant's MainDevice cast to GenericDevice, and GetItem, Update and Delete each append any
 * exception to the instance's ApplicationStateInfo before rethrowing it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Etikettierung.Entities;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData;

public class DruckerBerichtZuordnungManager
{
    private readonly Mandant _mandant;
    /// <summary>
    /// Collects the exceptions caught in GetItem, Update and Delete; each of them still rethrows,
    /// so callers see the failure too.
    /// </summary>
    private readonly ApplicationStateInfo _errors;

    public DruckerBerichtZuordnungManager(Mandant mandant)
    {
        _mandant = mandant;
        _errors = new ApplicationStateInfo();
    }

    /// <summary>
    /// Always returns an item, even for an unknown user; a database failure is recorded in _errors
    /// and rethrown.
    /// </summary>
    public DruckerBerichtZuordnungItem GetItem(string username)
    {
        try
        {
            DruckerBerichtZuordnungItem resultItem = new DruckerBerichtZuordnungItem();
            // The Timestamp column is cast to Money so the row version can be read as a decimal
            // with GetDecimal and then Base64-encoded into VersionStamp.
            string query =
                "SELECT Mandant, UserName, BerichtName, DruckerName, Bearbeitungsart, CAST(Timestamp AS Money) AS Versionstamp FROM USysabaUser " +
                "WHERE Mandant = @Mandant AND Username = @UserName";
            IGenericCommand cmd = ((GenericDevice)_mandant.MainDevice).GenericConnection.CreateSqlStringCommand(query);
            // Filters by this manager's _mandant.Id, not by any Mandant value carried in an item.
            cmd.AppendInParameter("Mandant", typeof(Int32), _mandant.Id);
            cmd.AppendInParameter("UserName", typeof(String), username);
            using (var result = cmd.ExecuteReader())
            {
                // With no rows, the item gets only its key data and a VersionStamp built from "0".
                // All report and printer fields keep the values a new DruckerBerichtZuordnungItem
                // starts with.
                if (!result.HasRows)
                {
                    resultItem.Mandant = _mandant.Id;
                    resultItem.UserName = username;
                    resultItem.KeyValue = username.Base64Encode();
                    resultItem.UuidValue = Guid.NewGuid().ToString();
                    resultItem.VersionStamp = "0".Base64Encode();
                }
                // Each row fills only the report and printer pair of its own mode, so a full
                // assignment needs up to thirteen rows. A row whose mode matches no case below
                // leaves every pair unchanged.
                while (result.Read())
                {
                    resultItem.Mandant = _mandant.Id;
                    resultItem.UserName = result.GetString("UserName");
                    // The stored mode is read as Int32, narrowed to short and then cast to
                    // EtikettModes. Update writes it as Int16, so the two methods agree on the
                    // short value of each mode.
                    switch ((EtikettModes)(short)result.GetInt32("Bearbeitungsart"))
                    {
                        case EtikettModes.Wareneingang:
                            resultItem.EkBericht = result.GetString("BerichtName");
                            resultItem.EkDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.Warenausgang:
                            resultItem.VkBericht = result.GetString("BerichtName");
                            resultItem.VkDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.Menue:
                            resultItem.MenuBericht = result.GetString("BerichtName");
                            resultItem.MenuDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.Lager:
                            resultItem.LagerBericht = result.GetString("BerichtName");
                            resultItem.LagerDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.FertAuftrag:
                            resultItem.FaBericht = result.GetString("BerichtName");
                            resultItem.FaDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.FertAufPos:
                            resultItem.FaPosBericht = result.GetString("BerichtName");
                            resultItem.FaPosDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.FaFertigmeldung:
                            resultItem.FaFertigmeldungBericht = result.GetString("BerichtName");
                            resultItem.FaFertigmeldungDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.Arbeitsplatz:
                            resultItem.ArbeitsplatzBericht = result.GetString("BerichtName");
                            resultItem.ArbeitsplatzDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.Arbeitsgang:
                            resultItem.ArbeitsgangBericht = result.GetString("BerichtName");
                            resultItem.ArbeitsgangDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.AdrStamm:
                            resultItem.AdresseStammBericht = result.GetString("BerichtName");
                            resultItem.AdresseStammDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.AdrBeleg:
                            resultItem.AdresseBelegBericht = result.GetString("BerichtName");
                            resultItem.AdresseBelegDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.Mitarbeiter:
                            resultItem.MitarbeiterBericht = result.GetString("BerichtName");
                            resultItem.MitarbeiterDrucker = result.GetString("DruckerName");
                            break;
                        case EtikettModes.Anlagen:
                            resultItem.AnlagenBericht = result.GetString("BerichtName");
                            resultItem.AnlagenDrucker = result.GetString("DruckerName");
                            break;
                    }

                    // UuidValue, VersionStamp and KeyValue are overwritten on every row, so the
                    // values from the last row read win. The query has no ORDER BY, so which row
                    // that is depends on the database.
                    resultItem.UuidValue = Guid.NewGuid().ToString();
                    resultItem.VersionStamp = result.GetDecimal("Versionstamp").ToString().Base64Encode();
                    resultItem.KeyValue = result.GetString("UserName").ToString().Base64Encode();
                }
            }
            return resultItem;
        }
        catch (Exception ex)
        {
            _errors.AppendException(ex);
            throw;
        }
    }

    /// <summary>
    /// Returns a blank item with no Mandant, user, key or version set, unlike the no-rows result of
    /// GetItem.
    /// </summary>
    public DruckerBerichtZuordnungItem GetTemplate()
    {
        var item = new DruckerBerichtZuordnungItem();
        return item;
    }

    public DruckerBerichtZuordnungItem Update(DruckerBerichtZuordnungItem item)
    {
        // If the device already has an open transaction, the upserts join it and this method
        // neither commits nor rolls it back. Otherwise it opens its own transaction and marks it
        // with inTransaction.
        IDbConnection conn = ((GenericDevice)_mandant.MainDevice).RealConnection();
        IDbTransaction tran = ((GenericDevice)_mandant.MainDevice).RealTransaction();
        // A row is identified by Mandant, UserName and Bearbeitungsart, so each mode of a user
        // maps to exactly one row.
        const string whereClause = "Mandant = @Mandant AND UserName = @UserName AND Bearbeitungsart = @Bearbeitungsart";
        List<CommandDefinition> commands = new List<CommandDefinition>();
        var inTransaction = false;
        try
        {
            if (tran == null)
            {
                tran = conn.BeginTransaction();
                inTransaction = true;
            }
            // PrepareUpdate always yields thirteen rows, one per mode, and modes with empty report
            // or printer values are upserted as well.
            var machines = PrepareUpdate(item);
            foreach (var machine in machines)
            {
                var parameters = GetDynamicParameters(machine);
                // GetDynamicParameters always returns exactly one parameter set, so every row gets
                // a command. Dapper runs a command once for each element of a list passed as its
                // parameters.
                if (parameters.Count > 0)
                    commands.Add(new CommandDefinition(
                        SqlBuilder.GetSqlUpsertString<USysabaUserItem>(conn, tran, "USysabaUser", whereClause),
                        parameters, tran, null, flags: CommandFlags.Buffered));

            }
            // All commands are built first and then executed in PrepareUpdate order on the same
            // connection and transaction. A failure part way through reaches the catch block,
            // which rolls back only a transaction this method opened.
            commands.ForEach(c => conn.Execute(c));
            if (inTransaction)
                tran.Commit();
            // Clearing the flag only after Commit returns means a failing Commit still takes the
            // rollback path in the catch block.
            inTransaction = false;
        }
        catch (Exception ex)
        {
            if (inTransaction)
                tran.Rollback();
            _errors.AppendException(ex);
            throw;
        }
        // Returns the caller's item unchanged, so its VersionStamp and UuidValue are not refreshed
        // from the database after the write.
        return item;
    }

    /// <summary>
    /// Removes the rows of every mode for the user in one statement. If the user has no rows,
    /// nothing is deleted and no error is raised.
    /// </summary>
    public void Delete(string username)
    {
        try
        {
            string sql = "DELETE FROM USysabaUser WHERE Mandant = @Mandant AND Username = @UserName";
            IGenericCommand cmd = ((GenericDevice)_mandant.MainDevice).GenericConnection.CreateSqlStringCommand(sql);
            cmd.AppendInParameter("Mandant", typeof(Int32), _mandant.Id);
            cmd.AppendInParameter("UserName", typeof(String), username);
            cmd.ExecuteNonQuery();
        }
        catch (Exception ex)
        {
            _errors.AppendException(ex);
            throw;
        }
    }

    /// <summary>
    /// Wraps the single parameter set in a list, because Update passes it to Dapper as a list of
    /// parameter sets.
    /// </summary>
    private List<DynamicParameters> GetDynamicParameters(USysabaUserItem item)
    {
        var result = new List<DynamicParameters>()
                     {
                             FillParameter(item.Mandant, item.UserName, item.Bearbeitungsart, item.BerichtName,
                                     item.DruckerName)
                         };
        return result;
    }

    /// <summary>
    /// Parameter types are fixed explicitly. Bearbeitungsart is sent as Int16 to match the short
    /// mode values produced by PrepareUpdate.
    /// </summary>
    private DynamicParameters FillParameter(int manId, string username, short etikettMode, string report, string printer)
    {
        DynamicParameters parameters = new DynamicParameters();
        parameters.Add("@Mandant", manId, dbType: DbType.Int32, direction: ParameterDirection.Input);
        parameters.Add("@UserName", username, dbType: DbType.String, direction: ParameterDirection.Input);
        parameters.Add("@Bearbeitungsart", etikettMode, dbType: DbType.Int16, direction: ParameterDirection.Input);
        parameters.Add("@BerichtName", report, dbType: DbType.String, direction: ParameterDirection.Input);
        parameters.Add("@DruckerName", printer, dbType: DbType.String, direction: ParameterDirection.Input);

        return parameters;
    }

    /// <summary>
    /// Maps each report and printer pair of the item to its own row with the matching EtikettModes
    /// value, the reverse of the switch in GetItem. Mandant is taken from the item, not from
    /// _mandant, so the caller must set it, for example from the item returned by GetItem.
    /// </summary>
    private List<USysabaUserItem> PrepareUpdate(DruckerBerichtZuordnungItem item)
    {
        var result = new List<USysabaUserItem>()
        {
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.EkBericht,
                DruckerName= item.EkDrucker, Bearbeitungsart = (short)EtikettModes.Wareneingang
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.VkBericht,
                DruckerName= item.VkDrucker, Bearbeitungsart = (short)EtikettModes.Warenausgang
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.MenuBericht,
                DruckerName= item.MenuDrucker, Bearbeitungsart = (short)EtikettModes.Menue
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.LagerBericht,
                DruckerName= item.LagerDrucker, Bearbeitungsart = (short)EtikettModes.Lager
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.FaBericht,
                DruckerName= item.FaDrucker, Bearbeitungsart = (short)EtikettModes.FertAuftrag
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.FaPosBericht,
                DruckerName= item.FaPosDrucker, Bearbeitungsart = (short)EtikettModes.FertAufPos
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.FaFertigmeldungBericht,
                DruckerName= item.FaFertigmeldungDrucker, Bearbeitungsart = (short)EtikettModes.FaFertigmeldung
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.ArbeitsplatzBericht,
                DruckerName= item.ArbeitsplatzDrucker, Bearbeitungsart = (short)EtikettModes.Arbeitsplatz
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.ArbeitsgangBericht,
                DruckerName= item.ArbeitsgangDrucker, Bearbeitungsart = (short)EtikettModes.Arbeitsgang
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.AdresseBelegBericht,
                DruckerName= item.AdresseBelegDrucker, Bearbeitungsart = (short)EtikettModes.AdrBeleg
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.AdresseStammBericht,
                DruckerName= item.AdresseStammDrucker, Bearbeitungsart = (short)EtikettModes.AdrStamm
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.MitarbeiterBericht,
                DruckerName= item.MitarbeiterDrucker, Bearbeitungsart = (short)EtikettModes.Mitarbeiter
            },
            new USysabaUserItem()
            {
                Mandant = item.Mandant, UserName = item.UserName, BerichtName= item.AnlagenBericht,
                DruckerName= item.AnlagenDrucker, Bearbeitungsart = (short)EtikettModes.Anlagen
            }
        };
        return result;
    }

}
