/*
 * Inserts reservation log rows into abaReservierungenProtokoll. The INSERT statement is built once
 * from a fresh ReservierungProtokoll of the first Mandant passed, with SCOPE_IDENTITY appended so
 * the new ID comes back. It is kept in static fields and reused for every later call.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Reservierung.Data;

public static class ReservierungProtokollData
{
    private const string ReadonlyProperties = "ID, Timestamp";
    private const string TableName = "abaReservierungenProtokoll";

    private static string _insertStatementNew;
    private static int? _userFieldCount;

    private static string GetInsertStatementWithUserfields(Mandant man)
    {
        if (!string.IsNullOrEmpty(_insertStatementNew))
            return _insertStatementNew;

        var reservierung = new ReservierungProtokoll(man);
        var statement = SqlBuilder.GetSqlInsertString(reservierung, TableName, null, ReadonlyProperties, false);
        statement += "; SELECT SCOPE_IDENTITY();";

        _userFieldCount ??= reservierung.UserDefinedFields.Count;
        _insertStatementNew = statement;
        return statement;
    }

    internal static void Insert(Mandant man, ReservierungProtokoll reservierungProtokoll)
    {
        string insert = GetInsertStatementWithUserfields(man);
        // A record with fewer user-defined fields than the cached statement was built with gets
        // them created first, so it carries every user field the statement contains.
        if (_userFieldCount > 0 && _userFieldCount > reservierungProtokoll.UserDefinedFields.Count)
            reservierungProtokoll.CreateUserDefinedFields(man);

        reservierungProtokoll.Id = man.MainDevice.ExecuteScalarWithUserFields<int>(insert, reservierungProtokoll);
    }
}
