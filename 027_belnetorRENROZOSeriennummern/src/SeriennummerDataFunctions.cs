/*
 * Database helpers for serial numbers: per-key counters backed by abaSeriennummernTan, existence
 * checks, the base date for new serial numbers, and data read from production orders. Each method
 * runs its own single query or stored procedure call on the caller's connection and transaction.
 * The readuncommitted queries can therefore also see uncommitted rows of other transactions.
 */
using belnetor.Sage100.Integration;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Extensions.Data;

using Dapper;

using System;
using System.Data;
using System.Linq;

namespace belnetor.RENROZO.Seriennummern
{
    public static class SeriennummerDataFunctions
    {
        /// <summary>
        /// Der StartTan für einen SeriennummernTan.
        /// </summary>
        /// <remarks>
        /// keine ändern, damit Kundenroutinen, die direkt auf die Tan-Tabelle zugreifen, mit Seriennummern weiterarbeiten können.
        /// </remarks>
        public const int SeriennummerStartTan = 100000;

        public const string TanPraefixSeriennummer = "Seriennummer_";
        public const string TanPraefixSeriennummerLfd = "Seriennummer_LFD_";

        public const string TanSuffixSeriennummer = "*";


        /// <summary>
        /// True when a row for the key exists; with no row, ExecuteScalar yields null, which Dapper
        /// turns into false.
        /// </summary>
        public static Boolean SeriennummernTanDefined(this IDbConnection conn, IDbTransaction transaction, string key, short manId)
        {
            string cmdText = @"select 1 from abaSeriennummernTan with (readuncommitted) where Mandant=@Mandant and [Key]=@Key";
            return conn.ExecuteScalar<Boolean>(cmdText, new { Mandant = manId, Key = key }, transaction);
        }

        /// <summary>
        /// For a key without a row, the increment is raised to at least SeriennummerStartTan before
        /// it is passed to GetTan; for example, an increment of 1 becomes 100000. Existing keys use
        /// the increment as given.
        /// </summary>
        public static int GetSeriennummernTan(this IDbConnection conn, IDbTransaction transaction, string key, short manId, int increment = 1)
        {
            if (!SeriennummernTanDefined(conn, transaction, key, manId))
                increment = Math.Max(SeriennummerStartTan, increment);

            return conn.GetTan(manId, "dbo.abaGetSeriennummernTan", key, increment, transaction);
        }


        public static Boolean SeriennummerExists(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer, int auspraegungId, string seriennummer)
        {
            string cmdText = @"select 1 from abaSeriennummern with (readuncommitted) where Mandant=@Mandant and Artikelnummer=@artikelnummer and AuspraegungId=@auspraegungId and Seriennummer=@seriennummer";
            return conn.ExecuteScalar<Boolean>(cmdText, new { Mandant = manId, artikelnummer, auspraegungId, seriennummer }, transaction);
        }

        /// <summary>
        /// Unlike the overload above, this ignores article and variant and checks the whole
        /// mandant.
        /// </summary>
        public static Boolean SeriennummerExists(IDbConnection conn, IDbTransaction transaction, short manId, string seriennummer)
        {
            string cmdText = @"select 1 from abaSeriennummern with (readuncommitted) where Mandant=@Mandant and Seriennummer=@Seriennummer";
            return conn.ExecuteScalar<Boolean>(cmdText, new { Mandant = manId, Seriennummer = seriennummer }, transaction);
        }

        /// <summary>
        /// The kind of base date comes from a mandant property with default 0. Belegdatum uses the
        /// application date and Systemdatum the current time. The two production order kinds read
        /// the actual or planned start of the order given by faBelId. A start that fails
        /// IsSageValidDateTime, and any other kind, falls back to DateTime.Now.
        /// </summary>
        public static DateTime GrundlageDatum(IDbConnection conn, IDbTransaction transaction, short manId, int? faBelId)
        {
            SeriennummerGrundlageDatum datumart = (SeriennummerGrundlageDatum)MandantPropertyManager.GetShortValue(conn, transaction, manId, 250209236, 0);

            switch (datumart)
            {
                case SeriennummerGrundlageDatum.Belegdatum:
                    return DateFunctions.AppDate;
                case SeriennummerGrundlageDatum.Systemdatum:
                    return DateTime.Now;
                case SeriennummerGrundlageDatum.IstStartterminFaAlternativSystemdatum:
                case SeriennummerGrundlageDatum.SollStartterminFaAlternativSystemdatum:
                    // Only these two fixed column names are ever concatenated into the query.
                    string cmdFieldName = datumart == SeriennummerGrundlageDatum.IstStartterminFaAlternativSystemdatum ? "Iststarttermin" : "Sollstarttermin";
                    string cmdText = @"select " + cmdFieldName + " from ELBELORPpsFaBelege with (readuncommitted) where Mandant=@Mandant and BelId=@BelId";
                    // With no matching order, ExecuteScalar<DateTime> returns default(DateTime),
                    // which then goes through the same validity check.
                    DateTime termin = conn.ExecuteScalar<DateTime>(cmdText, new { Mandant = manId, BelId = faBelId }, transaction);
                    if (termin.IsSageValidDateTime())
                        return termin;
                    else
                        return DateTime.Now;

                default:
                    return DateTime.Now;
            }
        }

        public static DateTime? GetFertigungsauftragLastMhd(IDbConnection conn, IDbTransaction transaction, short manId, int faBelId)
        {
            // The table name depends on the mandant and is concatenated into the query.
            string tableName = ProduktionFunctions.TableFertigungsAuftraege(conn, transaction, manId);

            string cmdText = @"select USER_FALetztesMHD from " + tableName + " with (readuncommitted) where Mandant = @Mandant and BelId = @BelId";
            DateTime termin = conn.ExecuteScalar<DateTime>(cmdText, new { Mandant = manId, BelId = faBelId }, transaction);
            if (termin.IsSageValidDateTime())
                return termin;

            return null;
        }

        /// <summary>
        /// Prefers the workplace of the most recent type 1 feedback with a non-empty workplace.
        /// Otherwise it returns a non-empty resource number from the order's operation positions;
        /// that query has no ordering, and the result is null if no such row exists.
        /// </summary>
        public static string GetFertigungsauftragMaschinenNr(IDbConnection conn, IDbTransaction transaction, short manId, int faBelId)
        {
            string cmdText = @"
select r.Arbeitsplatznummer 
from ELBELORPpsRueckmeldungen r with (readuncommitted)
where r.Mandant = @manId and r.Typ = 1 
and isnull(r.Arbeitsplatznummer, '') != ''
and r.BelID = @faBelId
order by r.RueckmeldungId desc
";
            string maschinenNr = conn.QueryFirstOrDefault<string>(cmdText, new { manId, faBelId }, transaction);
            if (!string.IsNullOrWhiteSpace(maschinenNr))
                return maschinenNr;

            cmdText = @"
select bpa.RessourceNummerAg 
from ELBELORPpsFaBelegeAGPositionen bpa with (readuncommitted)
where bpa.Mandant = @manId
and isnull(bpa.RessourceNummerAg, '') != ''
and bpa.BelID = @faBelId
";
            return conn.QueryFirstOrDefault<string>(cmdText, new { manId, faBelId }, transaction);

        }
    }
}
