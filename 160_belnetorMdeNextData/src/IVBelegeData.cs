/*
 * Answers inventory questions for one count list and storage place: whether the place belongs to
 * the list, and which article and variant combinations are already recorded on it.
 * GetIVPlatzPositionen gathers these combinations from up to three sources in turn and joins the
 * results into one list. Where SQL Server and SQLite differ, the SQL text is rewritten for SQLite.
 */
using belnetor.Data;
using Dapper;
using System.Data;

namespace belnetor.MdeNext.Data
{
    public static class IVBelegeData
    {
        public static bool LagerplatzDefined(IDbConnection conn, IDbTransaction trans, short manId, int zaehllisteId, int platzId)
        {
            var sql = "select 1 from abaMdeIVLagerplaetze where Mandant = @manId and ZaehllisteID = @zaehllisteId and PlatzID = @platzId";

            // When no row matches, the scalar is 0, so the result is true only when the place is
            // listed for the count list.
            var id = conn.ExecuteScalar<int>(sql, new { manId, zaehllisteId, platzId }, trans);

            return id == 1;
        }

        public static IEnumerable<MdeBelegPosition> GetIVPlatzPositionen(IDbConnection conn, IDbTransaction trans, short manId, int zaellisteId, int platzId)
        {
            // The first source is the positions of device documents that have an inventory
            // document type and are not yet processed (-1 marks true). They are linked to the
            // count list through a numeric Empfaenger equal to its ID.
            var sql = @"select p.Artikelnummer, p.AuspraegungID, p.PosType, p.LagerPlatzID 
                        from abaMdeBelegePositionen as p with (readuncommitted)
                        inner join abaMdeBelege as b  with (readuncommitted)
                        on p.Mandant = b.Mandant and p.MdeBelID = b.MdeBelID and p.SessionID = b.SessionID and p.MachineID = b.MachineID 
                        inner join abaMdeBelegarten as ba  with (readuncommitted)
                        on b.MdeBelegkennzeichen = ba.Kennzeichen
                        where b.Mandant = @manId and ba.IstInventur = -1 and b.IstVerarbeitet != -1 
                        and ISNUMERIC(b.Empfaenger) = 1 and cast(b.Empfaenger as int) = @zaellisteId
                        and p.LagerPlatzID = @platzId";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                // SQLite has no ISNUMERIC; the GLOB test keeps only values that contain no
                // character other than a digit.
                sql = sql.Replace("ISNUMERIC(b.Empfaenger) = 1", " b.Empfaenger NOT GLOB '*[^0-9]*'");
            }


            var pos = conn.Query<MdeBelegPosition>(sql, new { manId, zaellisteId, platzId }, trans, buffered: true).ToList();

            // The second source is scanned positions of inventory document types, matched to the
            // count list the same way through Empfaenger.
            sql = @"select Artikelnummer, AuspraegungID, LagerPlatzId 
                    from abaTmpMDEGescanntePositionen as gp with (readuncommitted) 
                    inner join abaMdeBelegarten ba on gp.MdeBelegKennzeichen = ba.Kennzeichen 
                    where gp.Mandant = @manId and ba.IstInventur = -1
                    and ISNUMERIC(gp.Empfaenger) = 1 and cast(gp.Empfaenger as int) = @zaellisteId
                    and gp.LagerPlatzId = @platzId";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                sql = sql.Replace("ISNUMERIC(gp.Empfaenger) = 1", "gp.Empfaenger NOT GLOB '*[^0-9]*'");
            }

            var scanpos = conn.Query<MdeBelegPosition>(sql, new { manId, zaellisteId, platzId }, trans, buffered: true);
            pos.AddRange(scanpos);

            // The third source, KHKIVBelegePositionen, is only read on other engines, so on SQLite
            // the list holds just the first two sources.
            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                return pos;
            }

            // The third source is the count list positions on this place with a positive
            // Istbestand. Duplicates across the three sources are kept.
            sql = @"select Artikelnummer, AuspraegungID, PlatzId as LagerPlatzId 
                    from KHKIVBelegePositionen as p with (readuncommitted) 
                    where p.Mandant = @manId and p.PlatzId = @platzId and p.ZaehllisteID = @zaellisteId and Istbestand > 0";

            if (conn.DBEngine() == DatabaseEngine.SqLite)
            {
                sql = sql.Replace("with (readuncommitted)", "");
            }

            var ivpos = conn.Query<MdeBelegPosition>(sql, new { manId, zaellisteId, platzId }, trans, buffered: true);

            pos.AddRange(ivpos);

            return pos;
        }
    }
}
