/*
 * Reads and writes rows of abaDisArtikelStatistikBenutzer through SQL text run with Dapper on a
 * connection and transaction the caller supplies. Rows are addressed either by the six-column key
 * (Mandant, Artikelnummer, AuspraegungID, Standort, ConnID, Benutzer) or by the identity RecordId.
 * An IstGeaendert value of -1 marks the rows the batch methods work on: SetGeaendert sets it, the
 * ResetGeaendert overloads clear it to 0, and GetDisponieren, GetGeaendertBenutzer and the batch
 * SetDisponieren filter on it. SetDispostapelMenge aggregates ELBELORDispostapel positions into
 * each row, SetDispostapelMengeDisponieren then copies that amount into Disponieren, and
 * ResetDispostapel clears it again.
 */
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Dapper;
using FastMember;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Disposition
{
    public static class DisArtikelStatistikBenutzerData
    {
        /// <summary>
        /// Matches all six key columns, so only the first matching row is wanted. Whatever
        /// DapperIntegration.QueryWithUserFieldsFirstOrDefault yields when nothing matches is
        /// returned unchanged.
        /// </summary>
        public static DisArtikelStatistikBenutzer Get(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string standort, int connId, string benutzer)
        {
            const string sqlTemplate = "select * from abaDisArtikelStatistikBenutzer where Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Standort = @standort and ConnID = @connId and Benutzer = @benutzer";

            var args = new
            {
                Mandant = manId,
                artikelnummer = artikelnummer,
                auspraegungId = auspraegungId,
                standort = standort,
                connId = connId,
                benutzer = benutzer
            };

            var item =  DapperIntegration.QueryWithUserFieldsFirstOrDefault<DisArtikelStatistikBenutzer>(conn, sqlTemplate, args, trans);
            return item;
        }

        /// <summary>
        /// Same filter without Standort, so it returns the rows of every location for this article
        /// variant, user and ConnID.
        /// </summary>
        public static IEnumerable<DisArtikelStatistikBenutzer> Get(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, int connId, string benutzer)
        {
            const string sqlTemplate = "select * from abaDisArtikelStatistikBenutzer where Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and ConnID = @connId and Benutzer = @benutzer";

            var args = new
            {
                Mandant = manId,
                artikelnummer = artikelnummer,
                auspraegungId = auspraegungId,
                connId = connId,
                benutzer = benutzer
            };

            var items = DapperIntegration.QueryWithUserFields<DisArtikelStatistikBenutzer>(conn, sqlTemplate, args, trans);
            return items;
        }

        /// <summary>
        /// Looks up by the identity column alone, with no Mandant or user filter.
        /// </summary>
        public static DisArtikelStatistikBenutzer Get(IDbConnection conn, IDbTransaction trans, int recordId)
        {
            const string sqlTemplate = "select * from abaDisArtikelStatistikBenutzer where RecordId = @RecordId";
            var args = new
            {
                RecordId = recordId
            };

            var item = DapperIntegration.QueryWithUserFieldsFirstOrDefault<DisArtikelStatistikBenutzer>(conn, sqlTemplate, args, trans);

            return item;
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, DisArtikelStatistikBenutzer item)
        {
            // The upsert matches on the same six columns as the first Get and takes their values
            // from the item's properties, so all six must be set. RecordId is passed to SqlBuilder
            // as the identity column.
            string sql = SqlBuilder.GetSqlUpsertString<DisArtikelStatistikBenutzer>(conn, trans, "abaDisArtikelStatistikBenutzer", "Mandant = @Mandant and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Standort = @standort and ConnID = @connId and Benutzer = @benutzer ", identityColumn:"RecordId", ignoreRowVersion:true);

            conn.Execute(sql, item, trans);
        }

        public static void Insert(IDbConnection conn, IDbTransaction trans, DisArtikelStatistikBenutzer item)
        {
            string sql = SqlBuilder.GetSqlInsertString<DisArtikelStatistikBenutzer>(conn, trans, "abaDisArtikelStatistikBenutzer",identityColumn: "RecordId", ignoreRowVersion: true);

            conn.Execute(sql, item, trans);
        }

        public static void Update(IDbConnection conn, IDbTransaction trans, DisArtikelStatistikBenutzer item)
        {
            // The update is keyed on Mandant and RecordId only, so the item must carry the
            // RecordId of an existing row, for example one read back by Get. A RecordId under
            // another Mandant updates nothing.
            string sql = SqlBuilder.GetSqlUpdateString<DisArtikelStatistikBenutzer>(conn, trans, "abaDisArtikelStatistikBenutzer", "Mandant = @Mandant and RecordId = @RecordId",identityColumn: "RecordId", ignoreRowVersion: true);

            conn.Execute(sql, item, trans);
        }

        public static void Delete(IDbConnection conn, IDbTransaction trans, short manId, int recordId)
        {
            // Both Mandant and RecordId must match. A RecordId that belongs to another Mandant
            // deletes no row and raises no error.
            const string sqlTemplate = "Delete from abaDisArtikelStatistikBenutzer where Mandant = @Mandant and RecordId = @RecordId";

            var args = new
            {
                Mandant = manId,
                RecordId = recordId
            };

            conn.Execute(sqlTemplate, args, trans);
        }

        public static IEnumerable<DisArtikelStatistikBenutzer> GetDisponieren(IDbConnection conn, IDbTransaction trans, int connId, short manId, string benutzer)
        {
            // The inner join drops statistic rows that have no matching abaDisArtikel row, and it
            // adds that article's IstFertigungsartikel and IstBestellartikel columns to the
            // result. Only rows marked IstGeaendert = -1 with a positive Disponieren or
            // DisponierenRahmen are returned. If both are NULL, both > 0 tests fail and the row is
            // excluded.
            const string sqlTemplate = "select b.*, a.IstFertigungsartikel, a.IstBestellartikel from abaDisArtikelStatistikBenutzer b inner join abaDisArtikel a on a.Mandant = b.Mandant and a.Artikelnummer = b.Artikelnummer " +
                                        " and a.AuspraegungId = b.AuspraegungId where b.ConnID = @connId and b.Mandant = @manId and b.Benutzer = @benutzer and b.IstGeaendert = -1 and (b.Disponieren > 0 or b.DisponierenRahmen > 0)";

            var args = new
            {
                connId = connId,
                manId = manId,
                benutzer = benutzer
            };


            // This uses plain Dapper Query, not the QueryWithUserFields helper that the Get
            // methods use. With Dapper's default buffering, all rows are read into memory before
            // the method returns.
            return conn.Query<DisArtikelStatistikBenutzer>(sqlTemplate, args, trans);
        }

        public static IEnumerable<DisArtikelStatistikBenutzer> GetGeaendertBenutzer(IDbConnection conn, IDbTransaction trans, short manId, string benutzer, string standort)
        {
	        // Unlike ResetGeaendert, neither GetGeaendertBenutzer overload filters on ConnID, so
	        // marked rows from every connection for this user are returned.
	        const string sqlTemplate = "select * from abaDisArtikelStatistikBenutzer where Mandant = @manId and Benutzer = @Benutzer and Standort = @Standort and IstGeaendert = -1";

	        var args = new
	        {
		        manId = manId,
		        benutzer = benutzer,
                standort = standort
	        };


	        return conn.Query<DisArtikelStatistikBenutzer>(sqlTemplate, args, trans);
        }

        public static IEnumerable<DisArtikelStatistikBenutzer> GetGeaendertBenutzer(IDbConnection conn, IDbTransaction trans, short manId, string benutzer)
        {
	        // Drops the Standort condition, so marked rows from all locations come back.
	        const string sqlTemplate = "select * from abaDisArtikelStatistikBenutzer where Mandant = @manId and Benutzer = @Benutzer and IstGeaendert = -1";

	        var args = new
	        {
		        manId = manId,
		        benutzer = benutzer
	        };


	        return conn.Query<DisArtikelStatistikBenutzer>(sqlTemplate, args, trans);
        }

        public static void ResetGeaendert(IDbConnection conn, IDbTransaction trans, int connId, short manId, string benutzer, string standort)
        {
            // Only rows currently at -1 are cleared to 0; rows holding NULL or any other value
            // stay as they are.
            const string sqlTemplate = "update abaDisArtikelStatistikBenutzer set IstGeaendert = 0 where ConnID = @connId and Mandant = @manId and Benutzer = @benutzer and Standort = @Standort and IstGeaendert = -1";

            var args = new
            {
                connId = connId,
                manId = manId,
                benutzer = benutzer,
                standort = standort
            };

            conn.Execute(sqlTemplate, args, trans);
        }
        public static void ResetGeaendert(IDbConnection conn, IDbTransaction trans, int connId, short manId, string benutzer)
        {
	        // Same reset across all locations of this user and ConnID.
	        const string sqlTemplate = "update abaDisArtikelStatistikBenutzer set IstGeaendert = 0 where ConnID = @connId and Mandant = @manId and Benutzer = @benutzer and IstGeaendert = -1";

	        var args = new
	        {
		        connId = connId,
		        manId = manId,
		        benutzer = benutzer
	        };

	        conn.Execute(sqlTemplate, args, trans);
        }

        public static void ResetGeaendert(IDbConnection conn, IDbTransaction trans, int recordId)
        {
	        // Single-row variant by RecordId, with no Mandant filter.
	        const string sqlTemplate = "update abaDisArtikelStatistikBenutzer set IstGeaendert = 0 where RecordId = @recordId and IstGeaendert = -1";

	        var args = new
	        {
		        recordId = recordId
	        };

	        conn.Execute(sqlTemplate, args, trans);
        }

        public static void SetGeaendert(IDbConnection conn, IDbTransaction trans, int recordId)
        {
	        // ISNULL treats a NULL marker as 0, so both NULL and 0 become -1. A row already at -1,
	        // or holding any other value, is left alone.
	        const string sqlTemplate = "update abaDisArtikelStatistikBenutzer set IstGeaendert = -1 where RecordId = @recordId and ISNULL(IstGeaendert, 0) = 0";

	        var args = new
	        {
		        recordId = recordId
	        };

	        conn.Execute(sqlTemplate, args, trans);
        }

        public static void SetDisponieren(IDbConnection conn, IDbTransaction trans, int recordId)
        {
	        // Copies the row's own Dispovorschlag into Disponieren for one RecordId. This
	        // overwrites any earlier value, with NULL if Dispovorschlag is NULL.
	        const string sqlTemplate = "update abaDisArtikelStatistikBenutzer set Disponieren = Dispovorschlag WHERE RecordId = @recordId";

	        var args = new
	        {
		        recordId = recordId
            };

	        conn.Execute(sqlTemplate, args, trans);
        }
        public static void SetDisponieren(IDbConnection conn, IDbTransaction trans, int connId, short manId, string benutzer, bool reset)
        {
	        string sqlTemplate = "";
            // If reset is true, Disponieren is set to NULL; if false, Dispovorschlag is copied as
            // in the single-row overload. Either way, only rows of this ConnID, Mandant and user
            // marked IstGeaendert = -1 change.
            if (reset)
                sqlTemplate = "update abaDisArtikelStatistikBenutzer set Disponieren = NULL WHERE ConnID = @connId and Mandant = @manId and Benutzer = @benutzer and IstGeaendert = -1";
            else
	            sqlTemplate = "update abaDisArtikelStatistikBenutzer set Disponieren = Dispovorschlag WHERE ConnID = @connId and Mandant = @manId and Benutzer = @benutzer and IstGeaendert = -1";

	        var args = new
	        {
		        connId = connId,
		        manId = manId,
                benutzer = benutzer
	        };

	        conn.Execute(sqlTemplate, args, trans);
        }

        public static void SetDispostapelMenge(IDbConnection conn, IDbTransaction trans, int connId, short manId, string benutzer, List<string> dispostapelList)
        {
            // Builds one OR-joined condition from the list. Each entry must be Stapelkennung and
            // StapelTyp separated by a comma: index [1] of the split is read, so an entry without
            // a comma throws IndexOutOfRangeException, and any parts after the second are ignored.
            // An empty list leaves the condition inside AND () empty, so at least one entry is
            // required.
            var queryStrings = string.Empty;
            foreach (var stapel in dispostapelList)
            {
                string stapelkennung = stapel.Split(',')[0];
                string stapelTypString = stapel.Split(',')[1];

                // The separator is added only once the string holds something, so the first entry
                // gets no leading OR. Example: two entries produce (kennung = first AND typ =
                // first) OR (kennung = second AND typ = second), with each value rendered as a
                // literal by SqlStrings.ToSqlString.
                if (!string.IsNullOrWhiteSpace(queryStrings))
                    queryStrings += " OR ";

                queryStrings += $"(ELBELORDispostapel.Stapelkennung = {SqlStrings.ToSqlString(stapelkennung)} AND ELBELORDispostapel.StapelTyp = {SqlStrings.ToSqlString(stapelTypString)}) \n";

            }
            
            // The same position filter appears three times, once per column set. DispostapelMenge
            // becomes the sum of MengeBasis over matching positions, or 0 when none match.
            // Dispostapel joins their Stapelkennung values with ';': FOR XML PATH('') yields
            // ';S1;S2' and STUFF drops the first character, giving 'S1;S2'. It is NULL when
            // nothing matches and lists a stack once per matching position. Liefertermin takes the
            // earliest matching date or keeps its current value. Every row of the ConnID, Mandant
            // and user is updated regardless of IstGeaendert, and READUNCOMMITTED reads the stack
            // tables without shared locks.
            var sqlTemplate = $@"update abaDisArtikelStatistikBenutzer 
set DispostapelMenge = ISNULL((SELECT SUM(ELBELORDispostapelPositionen.MengeBasis)
        FROM ELBELORDispostapel WITH(READUNCOMMITTED)
           INNER JOIN ELBELORDispostapelPositionen WITH(READUNCOMMITTED)
                ON ELBELORDispostapelPositionen.Mandant = ELBELORDispostapel.Mandant
                AND ELBELORDispostapelPositionen.Stapelkennung = ELBELORDispostapel.Stapelkennung
       WHERE ELBELORDispostapel.Mandant = abaDisArtikelStatistikBenutzer.Mandant
            AND ISNULL(ELBELORDispostapel.USER_Standort, @StandortOhne) = abaDisArtikelStatistikBenutzer.Standort
           AND ELBELORDispostapelPositionen.Artikelnummer = abaDisArtikelStatistikBenutzer.Artikelnummer
           AND ELBELORDispostapelPositionen.AuspraegungID = abaDisArtikelStatistikBenutzer.AuspraegungID
           AND ({queryStrings})),0)
, Dispostapel = (SELECT STUFF((SELECT ';' + ELBELORDispostapelPositionen.Stapelkennung
        FROM ELBELORDispostapel WITH(READUNCOMMITTED)
           INNER JOIN ELBELORDispostapelPositionen WITH(READUNCOMMITTED)
                ON ELBELORDispostapelPositionen.Mandant = ELBELORDispostapel.Mandant
                AND ELBELORDispostapelPositionen.Stapelkennung = ELBELORDispostapel.Stapelkennung
       WHERE ELBELORDispostapel.Mandant = abaDisArtikelStatistikBenutzer.Mandant
            AND ISNULL(ELBELORDispostapel.USER_Standort, @StandortOhne) = abaDisArtikelStatistikBenutzer.Standort
           AND ELBELORDispostapelPositionen.Artikelnummer = abaDisArtikelStatistikBenutzer.Artikelnummer
           AND ELBELORDispostapelPositionen.AuspraegungID = abaDisArtikelStatistikBenutzer.AuspraegungID
           AND ({queryStrings}) FOR XML PATH ('')), 1, 1, '')) 
, Liefertermin = ISNULL((SELECT TOP 1 ELBELORDispostapelPositionen.Liefertermin
        FROM ELBELORDispostapel WITH(READUNCOMMITTED)
           INNER JOIN ELBELORDispostapelPositionen WITH(READUNCOMMITTED)
                ON ELBELORDispostapelPositionen.Mandant = ELBELORDispostapel.Mandant
                AND ELBELORDispostapelPositionen.Stapelkennung = ELBELORDispostapel.Stapelkennung
       WHERE ELBELORDispostapel.Mandant = abaDisArtikelStatistikBenutzer.Mandant
            AND ISNULL(ELBELORDispostapel.USER_Standort, @StandortOhne) = abaDisArtikelStatistikBenutzer.Standort
           AND ELBELORDispostapelPositionen.Artikelnummer = abaDisArtikelStatistikBenutzer.Artikelnummer
           AND ELBELORDispostapelPositionen.AuspraegungID = abaDisArtikelStatistikBenutzer.AuspraegungID
           AND ({queryStrings})
       ORDER BY ELBELORDispostapelPositionen.Liefertermin ASC), abaDisArtikelStatistikBenutzer.Liefertermin)
 WHERE ConnID = @connId and Mandant = @manId and Benutzer = @benutzer /*and IstGeaendert = -1*/";



	        // StandortOhne maps a stack with no USER_Standort to the location value 'ohne', so
	        // such stacks match statistic rows whose Standort is 'ohne'.
	        var args = new
	        {
		        connId = connId,
		        manId = manId,
		        benutzer = benutzer,
                StandortOhne = "ohne" // wichtig -> rekursive aufrufe mit Standort = NULL funktioniert nicht. 
	        };

	        conn.Execute(sqlTemplate, args, trans);
        }
        public static void SetDispostapelMengeDisponieren(IDbConnection conn, IDbTransaction trans, int connId, short manId, string benutzer)
        {

	        // Only rows whose DispostapelMenge is above 0 change, so this relies on
	        // SetDispostapelMenge having run first; rows with 0 or NULL keep their Disponieren.
	        // DisponierenEKME is the amount divided by the row's UmrechnungsfaktorEK, for example
	        // 120 / 12 = 10. A NULL factor gives NULL. Under default settings, a factor of 0 makes
	        // SQL Server raise a divide-by-zero error, which fails the whole statement.
	        var sqlTemplate = @"update abaDisArtikelStatistikBenutzer set Disponieren = DispostapelMenge, DisponierenEKME = DispostapelMenge / abaDisArtikelStatistikBenutzer.UmrechnungsfaktorEK WHERE ConnID = @connId and Mandant = @manId and Benutzer = @benutzer /*and IstGeaendert = -1*/ AND DispostapelMenge > 0";



	        var args = new
	        {
		        connId = connId,
		        manId = manId,
		        benutzer = benutzer,
	        };

	        conn.Execute(sqlTemplate, args, trans);
        }

        public static void ResetDispostapel(IDbConnection conn, IDbTransaction trans, int connId, short manId, string benutzer)
        {
            // Clears only DispostapelMenge and Dispostapel for all rows of this user and ConnID.
            // Liefertermin and Disponieren, which were written from those values, keep their
            // contents.
            var sqlTemplate = @"update abaDisArtikelStatistikBenutzer set DispostapelMenge = NULL, Dispostapel = NULL WHERE ConnID = @connId and Mandant = @manId and Benutzer = @benutzer";

	        var args = new
	        {
		        connId = connId,
		        manId = manId,
		        benutzer = benutzer
	        };

	        conn.Execute(sqlTemplate, args, trans);
        }
    }
}
