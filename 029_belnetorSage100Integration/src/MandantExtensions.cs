using System.IO;

using belnetor.Sage100.Integration.Data;

using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration;

public static class MandantExtensions
{
    /// <summary>
    /// The employee number (ELBELORMitarbeiter.Nummer) of an ERP user, the current user when none is
    /// given; a user without an employee record is its own number.
    /// </summary>
    public static string GetMitarbeiternummer(this Mandant man, string userName = null)
    {
        userName ??= man.Benutzer.Name;
        const string sql = "select Nummer from ELBELORMitarbeiter WITH (ReadUnCommitted) where Mandant = @manId and UserName = @userName";
        var nummer = man.MainDevice.ExecuteScalar<string>(sql, new { manId = man.Id, userName });
        return string.IsNullOrWhiteSpace(nummer) ? userName : nummer;
    }

    /// <summary>
    /// The name under which the company's database connection is registered (ConnectionsManager).
    /// </summary>
    public static string ConnectionName(this Mandant man) =>
        belnetor.Data.DataConnection.GetConnectionId(Path.GetFileNameWithoutExtension(man.MainDevice.DatabaseFile), man.Id);
}
