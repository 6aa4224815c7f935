// Example: opens a scale from its abaWaage row in a SQLite file and runs one command on it.
//   Waage.Example <db> init <waageId> "<ProviderName>" "<ConnectionString>"   create the tables, write the row (Mandant 1)
//   Waage.Example <db> <waageId> wiegen | bewegung | tara <kg> | tarieren | zuwiegen
//                                | referenz <anzahl> <refId> | zaehlen <refId> | stueckgewicht <anzahl>
//   Waage.Example providers                                                   list the drivers
using System;
using System.Globalization;
using System.IO;
using belnetor.Waage.Core;
using Microsoft.Data.Sqlite;

namespace Waage.Example
{
    public static class Program
    {
        /// <summary>
        /// Init writes its row under this same Mandant, and Main passes it to GetWaage, so a row
        /// written by "init" is the one the scale commands then open.
        /// </summary>
        private const short Mandant = 1;

        public static int Main(string[] args)
        {
            // "providers" is tested before the length check because it is the only form that takes
            // a single argument; with any further argument it falls through to the usage text.
            if (args.Length == 1 && args[0] == "providers")
            {
                foreach (var p in ProviderHelper.Get())
                    Console.WriteLine("{0,-28} {1}", p.DisplayName, p.Assembly);
                return 0;
            }
            // Usage errors and unknown commands both exit with 2, error replies from the scale
            // with 1 and successes with 0, so a script can tell them apart.
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: Waage.Example <db> init <waageId> <ProviderName> <ConnectionString>");
                Console.Error.WriteLine("       Waage.Example <db> <waageId> wiegen|bewegung|tara <kg>|tarieren|zuwiegen|referenz <n> <id>|zaehlen <id>|stueckgewicht <n>");
                Console.Error.WriteLine("       Waage.Example providers");
                return 2;
            }
            // Registers SQLite's native library with SQLitePCL before the first SqliteConnection
            // is used.
            SQLitePCL.Batteries_V2.Init();
            using (var conn = new SqliteConnection("Data Source=" + args[0]))
            {
                // The second argument selects the mode: the word "init", or else a scale id that
                // int.Parse must read as a number.
                if (args[1] == "init")
                    return Init(conn, int.Parse(args[2]), args[3], args[4]);

                // Main hands the connection over without opening it; only Init opens it itself.
                var waage = WaageProviderFactory.GetWaage(Environment.UserName, conn, Mandant, int.Parse(args[1]));
                string machine = Environment.MachineName;
                WaageReply reply;
                switch (args[2])
                {
                    // Wiegen and Zuwiegen receive the scale's own Etikett and this machine's name,
                    // and the remaining arguments are left at 0 or null.
                    case "wiegen": reply = waage.Wiegen(waage.Etikett, 0, null, machine, 0, 0); break;
                    case "bewegung": reply = waage.WiegenInBewegung(); break;
                    // Parsing with InvariantCulture makes "12.5" mean 12.5 kg on every system,
                    // even where the local culture uses a comma as the decimal separator.
                    case "tara": reply = waage.Tara(decimal.Parse(args[3], CultureInfo.InvariantCulture)); break;
                    case "tarieren": reply = waage.TaraAusgleich(); break;
                    case "zuwiegen": reply = waage.Zuwiegen(waage.Etikett, 0, null, machine, 0, 0); break;
                    case "referenz": reply = waage.ReferenzAnzahl(decimal.Parse(args[3], CultureInfo.InvariantCulture), args[4], waage.Etikett); break;
                    case "zaehlen": reply = waage.Zaehlen(args[3], waage.Etikett, null, machine, 0, 0); break;
                    case "stueckgewicht": reply = waage.StueckgewichtBerechnen(decimal.Parse(args[3], CultureInfo.InvariantCulture)); break;
                    default: Console.Error.WriteLine("unknown command " + args[2]); return 2;
                }
                Print(reply);
                // A reply is treated as failed only when its MessageType is Error.
                return reply.MessageType == MessageType.Error ? 1 : 0;
            }
        }

        private static void Print(WaageReply reply)
        {
            // Every MessageType other than Error is printed as "OK".
            Console.WriteLine("MessageType: {0}", reply.MessageType == MessageType.Error ? "Error" : "OK");
            if (!string.IsNullOrEmpty(reply.Message)) Console.WriteLine("Message:     {0}", reply.Message);
            Console.WriteLine("Request:     {0}", reply.Request?.Trim());
            // A multi-line reply is joined with " | " so it fits on one output line; a null
            // Request or Reply prints as empty through the ?. operator.
            Console.WriteLine("Reply:       {0}", reply.Reply?.Trim().Replace("\r\n", " | "));
            var g = reply.GewichtLesenReply;
            // Replies that carry no weight reading end after the raw request and reply.
            if (g == null) return;
            Console.WriteLine("Brutto {0}  Tara {1}  Netto {2} {3}{4}", g.Bruttogewicht, g.Taragewicht, g.Nettogewicht, g.Einheit,
                g.InBewegung ? "  (in Bewegung)" : "");
            // IdentNummer, ProtokollId and ReferenzGewicht count as absent when they are 0, so
            // those lines appear only for replies that set them.
            if (g.IdentNummer != 0) Console.WriteLine("Ident:       {0}", g.IdentNummer);
            if (g.ProtokollId != 0) Console.WriteLine("ProtokollId: {0}", g.ProtokollId);
            if (g.ReferenzGewicht != 0) Console.WriteLine("Referenz:    {0} ({1})  Anzahl {2}", g.ReferenzGewicht, g.ReferenzGewichtId, g.Anzahl);
        }

        private static int Init(SqliteConnection conn, int waageId, string providerName, string connectionString)
        {
            conn.Open();
            // Each missing table is created from a script named after it, for example
            // sql/abaWaage.sql, in a "sql" folder beside the executable.
            string sqlDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql");
            foreach (string table in new[] { "abaWaage", "abaWaageProtokoll" })
            {
                var exists = conn.CreateCommand();
                exists.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @name";
                exists.Parameters.AddWithValue("@name", table);
                // A table is created only when sqlite_master does not list it, so repeated inits
                // keep the tables and the rows already in them.
                if (Convert.ToInt32(exists.ExecuteScalar()) == 0)
                {
                    var create = conn.CreateCommand();
                    create.CommandText = File.ReadAllText(Path.Combine(sqlDir, table + ".sql"));
                    create.ExecuteNonQuery();
                }
            }
            var cmd = conn.CreateCommand();
            // Deleting before inserting makes init repeatable: running it again for the same id
            // replaces the row instead of adding a second one. The row gets fixed values (1000 as
            // MaxGewicht, kg, 3 decimals, Aktiv -1); only the provider and connection string come
            // from the command line.
            cmd.CommandText = "DELETE FROM abaWaage WHERE Mandant = @man AND WaageId = @id; " +
                "INSERT INTO abaWaage (Mandant, WaageId, Waage, ProviderName, ConnectionString, MaxGewicht, Masseeinheit, Decimalstellen, Aktiv) " +
                "VALUES (@man, @id, @name, @prov, @conn, 1000, 'kg', 3, -1)";
            cmd.Parameters.AddWithValue("@man", Mandant);
            cmd.Parameters.AddWithValue("@id", waageId);
            cmd.Parameters.AddWithValue("@name", "Waage " + waageId);
            cmd.Parameters.AddWithValue("@prov", providerName);
            cmd.Parameters.AddWithValue("@conn", connectionString);
            cmd.ExecuteNonQuery();
            // Prints the key Mandant/WaageId together with the stored provider and connection
            // string.
            Console.WriteLine("abaWaage {0}/{1}: {2} | {3}", Mandant, waageId, providerName, connectionString);
            return 0;
        }
    }
}
