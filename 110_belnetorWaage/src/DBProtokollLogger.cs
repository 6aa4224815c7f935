/*
 * Stores weighing records in the abaWaageProtokoll table over a plain ADO.NET connection and reads
 * one back as a ProtokollItem with its GewichtLesenReply. Every public call goes through Run,
 * which opens the connection for the call only when it was closed. Command builds parameterised
 * commands from parallel name and value arrays, and Read maps the first result row with null
 * columns turned into null or zero. ProtokollLoggerMock keeps the same entries in a locked list
 * with ids counted from one.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Waage.Core;

/// <summary>
/// Writes weighings to abaWaageProtokoll and reads them back by protocol id or reference weight
/// id. The id is the next free number, so the table needs no identity column.
/// </summary>
public class DBProtokollLogger : IWaageProtokollLogger
{
    /// <summary>
    /// The order here is the order of the values in Log and of the parameter names, so a column
    /// added here needs its value at the same place.
    /// </summary>
    private const string Columns = "ProtokollId, WaageId, Benutzer, Request, Response, ReferenceId, DruckEtikett, Memo, MachineId, " +
        "MdeBelId, MdeBelPosId, Bruttogewicht, Taragewicht, Nettogewicht, Einheit, ReferenzGewicht, ReferenzGewichtId, Anzahl, Gedruckt";

    private readonly IDbConnection _conn;

    public DBProtokollLogger(IDbConnection conn)
    {
        _conn = conn;
    }

    public int Log(ProtokollItem item)
    {
        return Run(() =>
        {
            // COALESCE makes the first id 1 on an empty table; with 41 as the highest id the next
            // is 42. Convert copes with whatever numeric type the provider returns.
            item.ProtokollId = Convert.ToInt32(Command("SELECT COALESCE(MAX(ProtokollId), 0) + 1 FROM abaWaageProtokoll").ExecuteScalar());
            // Without a reply the weight columns get the defaults of an empty GewichtLesenReply.
            var reply = item.GewichtLesenReply ?? new GewichtLesenReply();
            // DruckEtikett is stored as -1 for true and 0 for false, which Read turns back;
            // Gedruckt always starts at 0.
            var values = new object[]
            {
                item.ProtokollId, item.WaageId, item.Benutzer, item.Request, item.Response, item.ReferenceId,
                (short)(item.DruckEtikett ? -1 : 0), item.Memo, item.MachineId, item.MdeBelId, item.MdeBelPosId,
                reply.Bruttogewicht, reply.Taragewicht, reply.Nettogewicht, reply.Einheit, reply.ReferenzGewicht,
                reply.ReferenzGewichtId, reply.Anzahl, (short)0
            };
            var names = Columns.Split(',').Select(c => "@" + c.Trim()).ToArray();
            IDbCommand cmd = Command($"INSERT INTO abaWaageProtokoll ({Columns}) VALUES ({string.Join(", ", names)})", names, values);
            cmd.ExecuteNonQuery();
            return item.ProtokollId;
        });
    }

    public ProtokollItem GetProtokollItem(int protokollId)
    {
        return Run(() => Read($"SELECT {Columns} FROM abaWaageProtokoll WHERE ProtokollId = @id", protokollId));
    }

    public ProtokollItem GetProtokollItemByReferenzGewicht(string referenzGewichtId)
    {
        return Run(() => Read($"SELECT {Columns} FROM abaWaageProtokoll WHERE ReferenzGewichtId = @id ORDER BY ProtokollId DESC", referenzGewichtId));
    }

    private T Run<T>(Func<T> action)
    {
        // connClosed marks that Run opened the connection, so only then is it closed again, also
        // when the action throws; a connection the caller opened stays open.
        bool connClosed = false;
        if (_conn.State != ConnectionState.Open)
        {
            _conn.Open();
            connClosed = true;
        }
        try
        {
            return action();
        }
        finally
        {
            if (connClosed)
                _conn.Close();
        }
    }

    private IDbCommand Command(string sql, string[] names = null, object[] values = null)
    {
        IDbCommand cmd = _conn.CreateCommand();
        cmd.CommandText = sql;
        for (int i = 0; names != null && i < names.Length; i++)
        {
            IDbDataParameter prm = cmd.CreateParameter();
            prm.ParameterName = names[i];
            // Null values become DBNull.Value so that they are written as SQL NULL.
            prm.Value = values[i] ?? DBNull.Value;
            cmd.Parameters.Add(prm);
        }
        return cmd;
    }

    private ProtokollItem Read(string sql, object id)
    {
        using (IDataReader reader = Command(sql, new[] { "@id" }, new[] { id }).ExecuteReader())
        {
            // Only the first row is read; the reference query sorts by ProtokollId descending, so
            // it yields the newest entry. No row gives null.
            if (!reader.Read())
                return null;
            // Null columns read as null text or zero, so an entry stored with nulls comes back
            // with zeros, not nulls.
            string Text(string c) => reader.IsDBNull(reader.GetOrdinal(c)) ? null : Convert.ToString(reader[c]);
            decimal Dec(string c) => reader.IsDBNull(reader.GetOrdinal(c)) ? 0m : Convert.ToDecimal(reader[c]);
            long Num(string c) => reader.IsDBNull(reader.GetOrdinal(c)) ? 0 : Convert.ToInt64(reader[c]);
            return new ProtokollItem
            {
                ProtokollId = (int)Num("ProtokollId"),
                WaageId = (int)Num("WaageId"),
                Benutzer = Text("Benutzer"),
                Request = Text("Request"),
                Response = Text("Response"),
                ReferenceId = (int)Num("ReferenceId"),
                DruckEtikett = Num("DruckEtikett") == -1,
                Memo = Text("Memo"),
                MachineId = Text("MachineId"),
                MdeBelId = Num("MdeBelId"),
                MdeBelPosId = (int)Num("MdeBelPosId"),
                GewichtLesenReply = new GewichtLesenReply
                {
                    ProtokollId = (int)Num("ProtokollId"),
                    WaageId = (int)Num("WaageId"),
                    Bruttogewicht = Dec("Bruttogewicht"),
                    Taragewicht = Dec("Taragewicht"),
                    Nettogewicht = Dec("Nettogewicht"),
                    Einheit = Text("Einheit"),
                    ReferenzGewicht = Dec("ReferenzGewicht"),
                    ReferenzGewichtId = Text("ReferenzGewichtId"),
                    Anzahl = Dec("Anzahl")
                }
            };
        }
    }
}

/// <summary>
/// Keeps the weighings in memory; used when a Waage is made without a logger.
/// </summary>
public class ProtokollLoggerMock : IWaageProtokollLogger
{
    private readonly List<ProtokollItem> _items = new List<ProtokollItem>();

    public int Log(ProtokollItem item)
    {
        lock (_items)
        {
            // Ids count 1, 2, 3 in the order logged; LastOrDefault below picks the newest entry
            // for a reference, like the DESC order of the database query.
            item.ProtokollId = _items.Count + 1;
            _items.Add(item);
            return item.ProtokollId;
        }
    }

    public ProtokollItem GetProtokollItem(int protokollId)
    {
        lock (_items)
            return _items.FirstOrDefault(i => i.ProtokollId == protokollId);
    }

    public ProtokollItem GetProtokollItemByReferenzGewicht(string referenzGewichtId)
    {
        lock (_items)
            return _items.LastOrDefault(i => i.GewichtLesenReply?.ReferenzGewichtId == referenzGewichtId);
    }
}
