/*
 * Answers inventory questions for one count list (Zaehlliste) and storage location.
 * LagerplatzDefined checks whether a location is registered for a count list. GetIVPlatzPositionen
 * collects the items recorded at that location from up to three sources and concatenates them
 * without removing duplicates: MDE document positions not yet processed, temporary scanned
 * positions, and on engines other than SQLite the KHK inventory positions with stock. Each SQL
 * text is written for SQL Server and rewritten by string replacement when the connection is
 * SQLite.
 */
using System;
using System.Data;
using belnetor.Extensions.Data;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    public static class IVBelegeData
    {
        /// <summary>
        /// Dapper's ExecuteScalar returns 0 for an int when no row exists, so a missing
        /// registration yields false; any match yields 1 and true.
        /// </summary>
        public static bool LagerplatzDefined(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId, int platzId)
        {
            var sql = "select 1 from abaMdeIVLagerplaetze where Mandant = @manId and ZaehllisteID = @zaehllisteId and PlatzID = @platzId";

            return conn.ExecuteScalar<int>(sql, new { manId = manId, zaehllisteId = zaehllisteId, platzId = platzId }, trans) == 1;
        }

        public static IEnumerable<MdeBelegPosition> GetIVPlatzPositionen(IDbConnection conn, IDbTransaction trans, short manId, int zaellisteId, int platzId)
        {
            // Source one: positions of MDE documents whose type has IstInventur = -1, whose
            // IstVerarbeitet is not -1, and whose Empfaenger text holds the count list number.
            var sql = "select p.Artikelnummer, p.AuspraegungID, p.PosType, p.LagerPlatzID " +
                                " from abaMdeBelegePositionen as p with (readuncommitted)" +
                                " inner join abaMdeBelege as b  with (readuncommitted)" +
                                " on p.Mandant = b.Mandant and p.MdeBelID = b.MdeBelID and p.SessionID = b.SessionID and p.MachineID = b.MachineID" +
                                "  inner join abaMdeBelegarten as ba  with (readuncommitted)" +
                                " on b.MdeBelegkennzeichen = ba.Kennzeichen" +
                                " where b.Mandant = @manId and ba.IstInventur = -1 and b.IstVerarbeitet != -1 and ISNUMERIC(b.Empfaenger) = 1 and cast(b.Empfaenger as int) = @zaellisteId and p.LagerPlatzID = @platzId";

            // SQLite has no table hints, so the hints are stripped. The numeric check becomes a
            // GLOB that passes when Empfaenger contains at least one digit.
            if (conn.DBEngine() == DatabaseEngine.Sqlite) sql = sql.Replace("with (readuncommitted)", "");
            if (conn.DBEngine() == DatabaseEngine.Sqlite) sql = sql.Replace("ISNUMERIC(b.Empfaenger) = 1", " b.Empfaenger GLOB '*[0-9]*'");

            // ToList gives a mutable list so the later sources can be appended with AddRange.
            var positionen = conn.Query<MdeBelegPosition>(sql, new { manId = manId, zaellisteId = zaellisteId, platzId = platzId }, trans).ToList();

            // Source two: scanned positions held in the temporary table, filtered the same way but
            // without an IstVerarbeitet condition.
            sql = "select Artikelnummer, AuspraegungID, LagerPlatzId " +
                  " from abaTmpMDEGescanntePositionen as gp with (readuncommitted) " +
                  " inner join abaMdeBelegarten ba on gp.MdeBelegKennzeichen = ba.Kennzeichen " +
                  " where gp.Mandant = @manId and ba.IstInventur = -1 and ISNUMERIC(gp.Empfaenger) = 1 and cast(gp.Empfaenger as int) = @zaellisteId and gp.LagerPlatzId = @platzId";

            if (conn.DBEngine() == DatabaseEngine.Sqlite) sql = sql.Replace("with (readuncommitted)", "");
            if (conn.DBEngine() == DatabaseEngine.Sqlite) sql = sql.Replace("ISNUMERIC(gp.Empfaenger) = 1", "gp.Empfaenger GLOB '*[0-9]*'");


            var pnNochNichtGebucht = conn.Query<MdeBelegPosition>(sql, new { manId = manId, zaellisteId = zaellisteId, platzId = platzId }, trans);

            positionen.AddRange(pnNochNichtGebucht);

            // On SQLite the result holds only the first two sources; the KHK table is not queried.
            if(conn.DBEngine() == DatabaseEngine.Sqlite) return positionen;

            // Source three: KHK inventory positions with Istbestand > 0. PlatzId is aliased to
            // LagerPlatzId so Dapper maps it to the same property as the other two queries.
            sql = "select Artikelnummer, AuspraegungID, PlatzId as LagerPlatzId from KHKIVBelegePositionen as p with (readuncommitted) " +
                                " where p.Mandant = @manId and p.PlatzId = @platzId and p.ZaehllisteID = @zaellisteId and Istbestand > 0";

            var pnNochNichtErfasst = conn.Query<MdeBelegPosition>(sql, new { manId = manId, zaellisteId = zaellisteId, platzId = platzId }, trans);

            positionen.AddRange(pnNochNichtErfasst);

            return positionen;

        }
    }
}
