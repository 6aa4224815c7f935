/*
 * Maps a user name to the employee number stored for it in the client's employee table, and falls
 * back to the user name itself when no non-blank number is found.
 */
namespace belnetor.Sage100.Integration.Pps
{
	using Renlarex.OfficeLine.Data;
	using Renlarex.OfficeLine.Engine;
	using Logging;
	using belnetor.Sage100.Integration.Data;

	public static class PpsFunctions
	{
		public static string Mitarbeiternummer(Mandant man, string userName)
		{
			string sqlComm = "select Nummer from ELBELORMitarbeiter WITH (ReadUnCommitted) where Mandant = @manId and UserName = @userName";
			string nummer = man.MainDevice.ExecuteScalar<string>(sqlComm, new { manId = man.Id, userName = userName });

			if (string.IsNullOrWhiteSpace(nummer))
				nummer = userName;	//wäre z.B. beim WS so

			return nummer;
		}
	}
}
