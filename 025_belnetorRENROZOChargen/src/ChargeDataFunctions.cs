/*
 * Holds the helpers behind batch numbering: a per-Mandant counter keyed by a string, existence
 * checks against ELBELORChargen, the date new batches are based on, and two lookups on a
 * production order (its last best-before date and its machine or work-center number). The counter
 * helpers are extension methods on the connection. A key that has no counter row yet gets its
 * increment raised, so its numbering starts at ChargeStartTan. All queries read with
 * readuncommitted inside the caller's transaction.
 */
using belnetor.Sage100.Integration;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Extensions.Data;
using Dapper;
using System;
using System.Data;
using System.Linq;

namespace belnetor.RENROZO.Chargen
{
    public static class ChargeDataFunctions
    {
        public const int ChargeStartTan = 100000;
        public const string TanPraefixCharge = "Charge_";
        public const string TanPraefixChargeLfd = "Charge_LFD_";
        public const string TanSuffixCharge = "*";

        #region TAN 

        /// <summary>
        /// ExecuteScalar&lt;bool&gt; yields false when no row exists for the key, and true for the
        /// selected 1.
        /// </summary>
        public static bool ChargenTanDefined(this IDbConnection conn, IDbTransaction transaction, string key, Int16 manId)
        {
            string sql = "select 1 from dalnoViaTan with (readuncommitted) where Mandant=@Mandant and [Key]=@Key";
            var p = new { Mandant = manId, Key = key };
            return conn.ExecuteScalar<bool>(sql, p, transaction);
        }

        /// <summary>
        /// For a key without a row, the increment passed to dbo.abaGetChargenTan is at least
        /// ChargeStartTan, so an increment of 1 becomes 100000. Keys that already exist use the
        /// increment as given.
        /// </summary>
        public static int GetChargenTan(this IDbConnection conn, IDbTransaction transaction, string key, Int16 manId, int increment = 1)
        {
            if (!ChargenTanDefined(conn, transaction, key, manId))
                increment = Math.Max(ChargeStartTan, increment);
                
            return conn.GetTan(manId, "dbo.abaGetChargenTan", key, increment, transaction);
        }

        #endregion

        public static bool ChargeExists(IDbConnection conn, IDbTransaction transaction, Int16 manId, string artikel, Int32 auspraegungId, string charge)
        {
            string sql = "select 1 from ELBELORChargen with (readuncommitted) where Mandant=@Mandant and Artikel=@Artikel and AuspraegungId=@AuspraegungId and Charge=@Charge";
            var p = new { Mandant = manId, Artikel = artikel, AuspraegungId = auspraegungId, Charge = charge };
            return conn.ExecuteScalar<bool>(sql, p, transaction);
        }

        /// <summary>
        /// Unlike the overload above, this one ignores article and variant and checks the number
        /// across the whole Mandant.
        /// </summary>
        public static bool ChargeExists(IDbConnection conn, IDbTransaction transaction, Int16 manId, string charge)
        {
            string sql = "select 1 from ELBELORChargen with (readuncommitted) where Mandant=@Mandant and Charge=@Charge";
            var p = new { Mandant = manId, Charge = charge };
            return conn.ExecuteScalar<bool>(sql, p, transaction);
        }

        public static DateTime GrundlageDatum(IDbConnection conn, IDbTransaction transaction, Int16 manId, int? faBelId)
        {
            // The Mandant setting is read as a short with default 0 and cast to the enum; values
            // not named below fall to the default branch and use the current time.
            var datumEinstellung = (ChargennummerGrundlageDatum)MandantPropertyManager.GetShortValue(conn, transaction, manId, 250203836, (short)0);
            switch (datumEinstellung)
            {
                case ChargennummerGrundlageDatum.Belegdatum:
                    return DateFunctions.AppDate;
                case ChargennummerGrundlageDatum.Systemdatum:
                    return DateTime.Now;
                case ChargennummerGrundlageDatum.IstStartterminFaAlternativSystemdatum:
                case ChargennummerGrundlageDatum.SollStartterminFaAlternativSystemdatum:
                    // The column name comes from one of two fixed literals, so the interpolated
                    // SQL takes in no outside text.
                    string fieldName = datumEinstellung == ChargennummerGrundlageDatum.IstStartterminFaAlternativSystemdatum ? "Iststarttermin" : "Sollstarttermin";
                    string sqlF = $"select {fieldName} from ELBELORPpsFaBelege with (readuncommitted) where Mandant=@Mandant and BelId=@BelId";
                    // A missing order row or a null column gives default(DateTime), which goes
                    // through the same validity check; any value that fails it falls back to the
                    // current time.
                    var dF = conn.ExecuteScalar<DateTime>(sqlF, new { Mandant = manId, BelId = faBelId }, transaction);
                    if (dF.IsSageValidDateTime())
                        return dF;

                    return DateTime.Now;
                default:
                    return DateTime.Now;
            }
        }

        /// <summary>
        /// The order table name comes from ProduktionFunctions for the Mandant. Returns null unless
        /// the stored value passes IsSageValidDateTime.
        /// </summary>
        public static DateTime? GetFertigungsauftragLastMhd(IDbConnection conn, IDbTransaction transaction, Int16 manId, int faBelId)
        {
            var tableFaBelege = ProduktionFunctions.TableFertigungsAuftraege(conn, transaction, manId);

            var sql = $"select USER_FALetztesMHD from {tableFaBelege} with (readuncommitted) where Mandant = @Mandant and BelId = @BelId";
            var d = conn.ExecuteScalar<DateTime>(sql, new { Mandant = manId, BelId = faBelId }, transaction);
            if (d.IsSageValidDateTime())
                return d;

            return null;
        }

        public static string GetFertigungsauftragMaschinenNr(IDbConnection conn, IDbTransaction transaction, Int16 manId, int faBelId)
        {
            var p = new { manId, faBelId };
            // Takes the workstation of the newest feedback of type 1 (highest RueckmeldungId) that
            // has a non-blank number.
            var sql = "select r.Arbeitsplatznummer from ELBELORPpsRueckmeldungen r with (readuncommitted) where r.Mandant = @manId and r.Typ = 1 and isnull(r.Arbeitsplatznummer, '') != '' and r.BelID = @faBelId order by r.RueckmeldungId desc";
            string arbeitsplatznummer = conn.QueryFirstOrDefault<string>(sql, p, transaction);
            if (!string.IsNullOrWhiteSpace(arbeitsplatznummer))
                return arbeitsplatznummer;

            // This is the fallback when no such feedback exists: the first non-blank resource
            // number on the order's operation positions. The query has no order by, so which row
            // comes first is not fixed. Null when neither query finds a value.
            sql = "select bpa.RessourceNummerAg from ELBELORPpsFaBelegeAGPositionen bpa with (readuncommitted) where bpa.Mandant = @manId and isnull(bpa.RessourceNummerAg, '') != '' and bpa.BelID = @faBelId";
            return conn.QueryFirstOrDefault<string>(sql, p, transaction);
        }
    }
}
