/*
 * Reads and deletes single dalnoViaWareneinsatz rows addressed by Mandant, WareneinsatzID and
 * MachineID, and declares the row type that Dapper maps them into. Get and both Delete overloads
 * run on the caller's connection and transaction.
 */
using System;
using System.Data;
using Dapper;

namespace belnetor.RENROZO.Chargen.Wareneinsatz
{
    public static class ChargenWareneinsatzData
    {
        private const string Table = "dalnoViaWareneinsatz";

        /// <summary>
        /// These three columns pick out one row. DeleteStatement builds on this clause, while Get
        /// repeats the same condition in its own text.
        /// </summary>
        private const string ItemClause = "Mandant = @Mandant AND WareneinsatzID = @WareneinsatzID AND MachineID = @MachineID";

        private static readonly string DeleteStatement = "DELETE FROM " + Table + " WHERE " + ItemClause;

        /// <summary>
        /// QueryFirstOrDefault returns null when no row matches. READUNCOMMITTED lets the read see
        /// rows that other transactions have not committed yet.
        /// </summary>
        public static ChargenWareneinsatzItem Get(IDbConnection conn, IDbTransaction trans, short mandantId, int wareneinsatzId, string machineId)
        {
            var query = "SELECT * FROM dalnoViaWareneinsatz WITH (READUNCOMMITTED) WHERE Mandant = @Mandant AND WareneinsatzID = @WareneinsatzID AND MachineID = @MachineID";
            return conn.QueryFirstOrDefault<ChargenWareneinsatzItem>(query, new { Mandant = mandantId, WareneinsatzID = wareneinsatzId, MachineID = machineId }, trans);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, ChargenWareneinsatzItem item)
        {
            conn.Execute(DeleteStatement, item, trans);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, short mandantId, int wareneinsatzId, string machineId)
        {
            conn.Execute(DeleteStatement, new{ Mandant = mandantId, WareneinsatzID = wareneinsatzId, MachineID = machineId }, trans);
        }
    }

    /// <summary>
    /// Row shape of dalnoViaWareneinsatz: the WE columns hold the input batch, and the plain
    /// columns hold the batch that received it.
    /// </summary>
    public class ChargenWareneinsatzItem
    {
        public short Mandant { get; set; }

        public int WareneinsatzID { get; set; }

        public string MachineID { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public string Charge { get; set; }
	
        public string WEArtikelnummer { get; set; }

        public int WEAuspraegungID { get; set; }

        public string WECharge { get; set; }

        public string Bemerkungen { get; set; }

        public DateTime Datum { get; set; }

        public string StatusBearbeiter { get; set; }

        public DateTime? StatusDatum { get; set; }

        public int? FABelID { get; set; }

        public string Arbeitsplatznummer { get; set; }

        public int? RueckmeldungId { get; set; }

        public Guid RowGuid { get; set; }

        public Byte[] Timestamp { get; set; }
    }
}
