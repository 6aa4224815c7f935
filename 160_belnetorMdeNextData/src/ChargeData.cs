/*
 * Reads a batch row and the newest block reason for a batch through Dapper; Get adds the
 * AuspraegungID filter only when DatabaseState.HasRvb is set.
 */
using System.Data;
using belnetor.Data;
using belnetor.Mde.Next.Data;
using Dapper;

namespace belnetor.MdeNext.Data;

public static class ChargeData
{
    public static ChargenItem? Get(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string charge)
    {
        var sql = "select * from ELBELORChargen with (readuncommitted) where Mandant = @manId and Artikel = @artikelnummer and Charge = @charge";
        if (DatabaseState.HasRvb)
        {
            sql += " and AuspraegungID = @auspraegungId";
        }
        // SQLite accepts no table hints, so the readuncommitted hint is cut out of the text before
        // the query runs.
        if (conn.DBEngine() == DatabaseEngine.SQLite)
        {
            sql = sql.Replace("with (readuncommitted)", "");
        }


        var queryParams = new
        {
            manId,
            artikelnummer,
            auspraegungId,
            charge
        };

        return conn.QueryWithUserFieldsFirstOrDefault<ChargenItem>(sql, queryParams, trans);
    }

    /// <summary>
    /// Takes the block row with the newest GesperrtDatum. Its Bezeichnung is returned only when
    /// IstGesperrt is -1; a row with any other value still yields its Sperrgrund but a null
    /// Bezeichnung. With no matching row, QueryFirstOrDefault gives null.
    /// </summary>
    public static SperrgrundItem GetChargeSperrgrund(IDbConnection conn, IDbTransaction? trans, short manId, string artikelnummer, int auspraegungId, string charge)
    {
        var sql = "select Sperrgrund, case when IstGesperrt = -1 then Bezeichnung else null end Bezeichnung from dalnoViaSperrgruende with (readuncommitted) where " +
            "Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Charge = @charge" +
            " order by GesperrtDatum desc";
        return conn.QueryFirstOrDefault<SperrgrundItem>(sql, new
        {
            manId,
            artikelnummer = artikelnummer.ToDbString(),
            auspraegungId,
            charge = charge.ToDbString()
        }, trans);
    }
}
