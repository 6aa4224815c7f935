/*
 * Builds batch stock queries as strings whose columns, joins and grouping depend on two switches.
 * A non-zero platzId narrows the query to one storage place and adds a PlatzID column.
 * DatabaseState.HasRvb adds batch detail columns and a match on AuspraegungID. GetBestandChargen
 * starts from the stock view, so only batches that have stock rows appear. GetChargeBestand starts
 * from the batch table for a given list of batch names, and on SQLite it swaps in a query without
 * stock. Both map rows to ChargeBestandItem through Dapper.
 */
using System.Data;
using belnetor.Data;
using belnetor.Mde.Next.Data;
using Dapper;

namespace belnetor.MdeNext.Data;

public static class ChargeBestandData
{
    /// <summary>
    /// Sums MengeBasis per batch for one article and variant. A platzId of 0 means no place filter,
    /// so stock on every place is added into one row per batch; any other value gives one row per
    /// batch at that place. Without HasRvb, FreigabeStatus is the constant 3 rather than the view's
    /// column.
    /// </summary>
    public static IEnumerable<ChargeBestandItem> GetBestandChargen(IDbConnection conn, IDbTransaction trans, short mandant, string artikel, int auspraegungId, int platzId, short? status)
    {
        var sql = "select b.Mandant, b.Artikelnummer Artikel, b.AuspraegungID, b.Charge, b.Verfallsdatum";
        if (platzId != 0)
        {
            sql += ", b.lagerplatzid PlatzID";
        }
        sql += ", SUM(b.MengeBasis) Bestand ";
        sql += DatabaseState.HasRvb ? ", c.USER_ErstelltDatum as ErstelltDatum, c.USER_ChargeExtern as ChargeExtern, b.FreigabeStatus " : ", 3 as FreigabeStatus ";
        sql += " from abavwMdeArtikelBestand b " +
                "inner join ELBELORChargen c with(readuncommitted) " +
                "   on c.Mandant = b.Mandant and c.Artikel = b.Artikelnummer and c.Charge = b.Charge";
        if (DatabaseState.HasRvb)
        {
            sql += " and c.AuspraegungID = b.AuspraegungID";
        }
        sql += " where b.Mandant = @mandant and b.Artikelnummer = @artikel and b.AuspraegungID = @auspraegungID";
        if (platzId != 0)
        {
            sql += " and b.lagerplatzid = @platzId";
        }
        // Each optional column added to the select list is repeated here, because the SQL group by
        // must name every column that is not summed.
        sql += " group by b.Mandant, b.Artikelnummer, b.AuspraegungID, b.Charge, b.Verfallsdatum";
        if (platzId != 0)
        {
            sql += ", b.lagerplatzid";
        }
        if (DatabaseState.HasRvb)
        {
            sql += ", c.USER_ErstelltDatum, c.USER_ChargeExtern, b.FreigabeStatus";
        }

        var queryParams = new
        {
            mandant,
            artikel,
            auspraegungID = auspraegungId,
            platzId
        };

        return conn.Query<ChargeBestandItem>(sql, queryParams, trans);
    }

    /// <summary>
    /// Returns a row for each requested batch even when it has no stock, because the stock view is
    /// left joined. The view filters sit in the on clause, so they drop stock rows, not batches.
    /// Example: platzId 5 with stock only at place 7 matches no view row, so the batch comes back
    /// with PlatzID 5 and a null sum for Bestand.
    /// </summary>
    public static IEnumerable<ChargeBestandItem> GetChargeBestand(IDbConnection conn, IDbTransaction? trans, short mandant, int platzId, string artikel, int auspraegungId, string[] chargen)
    {
        var sql = "select c.Mandant, c.Artikel, b.AuspraegungID, c.Charge, c.Verfallsdatum";
        if (platzId != 0)
        {
            sql += ", isnull(b.lagerplatzid, @platzId) PlatzID";
        }
        sql += ", SUM(b.MengeBasis) Bestand ";
        sql += DatabaseState.HasRvb ? ", c.USER_ErstelltDatum as ErstelltDatum, c.USER_ChargeExtern as ChargeExtern, c.abaFreigabeStatus FreigabeStatus " : ", 3 as FreigabeStatus ";

        sql += " from ELBELORChargen c " +
            " left join abavwMdeArtikelBestand b with(readuncommitted) " +
            "   on c.Mandant = b.Mandant and c.Artikel = b.Artikelnummer and c.Charge = b.Charge ";
        if (platzId != 0)
        {
            sql += " and isnull(b.lagerplatzid, @platzId) = @platzId";
        }
        if (DatabaseState.HasRvb)
        {
            sql += " and c.AuspraegungID = b.AuspraegungID";
        }
        sql += " and b.AuspraegungID = @auspraegungID";
        sql += " where c.Mandant = @mandant and c.Artikel = @artikel and c.Charge in @chargen";
        if (DatabaseState.HasRvb)
        {
            sql += " and isnull(b.AuspraegungID, @auspraegungID)  = @auspraegungID ";
            sql += " and c.AuspraegungID = @auspraegungID";
        }
        sql += " group by c.Mandant, c.Artikel, b.AuspraegungID, c.Charge, c.Verfallsdatum";
        if (platzId != 0)
        {
            sql += ", isnull(b.lagerplatzid, @platzId)";
        }
        if (DatabaseState.HasRvb)
        {
            sql += ", c.USER_ErstelltDatum, c.USER_ChargeExtern, c.abaFreigabeStatus";
        }

        // On SQLite the statement built above is discarded: batches are read alone, with PlatzID
        // and Bestand fixed at 0. Without HasRvb, no AuspraegungID column is selected.
        if (conn.DBEngine() == DatabaseEngine.SQLite)
        {
            sql = "select c.Mandant, c.Artikel, c.Charge, c.Verfallsdatum, 0 PlatzID, 0 Bestand ";
            sql += DatabaseState.HasRvb ? ", c.AuspraegungID, c.USER_ErstelltDatum as ErstelltDatum, c.USER_ChargeExtern as ChargeExtern, c.abaFreigabeStatus FreigabeStatus " : ", 3 as FreigabeStatus ";
            sql += " from ELBELORChargen c " +
                    " where c.Mandant = @mandant and c.Artikel = @artikel and c.Charge in @chargen";
            if (DatabaseState.HasRvb)
            {
                sql += " and c.AuspraegungID = @auspraegungId";
            }
        }

        var queryParams = new
        {
            mandant,
            platzId,
            artikel,
            auspraegungId,
            chargen
        };

        return conn.Query<ChargeBestandItem>(sql, queryParams, trans);
    }
}
