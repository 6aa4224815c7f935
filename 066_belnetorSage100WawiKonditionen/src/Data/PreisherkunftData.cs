/*
 * Reads the data behind a price's origin: the names of price lists and discount lists by their ID,
 * and the number, price and currency of the purchase document line that covers a sales line's
 * demand. Each method runs one query on the client's main device, filtered by the client id, and
 * returns a single value or a single row.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;
using System.Text;

namespace belnetor.Sage100.Wawi.Konditionen.Data
{
    public static class PreisherkunftData
    {
        /// <summary>
        /// Returns the Bezeichnung of the price list with this ID; the return type is nullable for
        /// the case where no row matches.
        /// </summary>
        public static string? GetPreislistBezeichnung(Mandant man, int listeId)
        {
            const string sql = "select Bezeichnung from ELBELORPreislisten where Mandant = @manId and ID = @listeId";
            return man.MainDevice.ExecuteScalar<string>(sql, new { manId = man.Id, listeId });
        }
        /// <summary>
        /// Same lookup as GetPreislistBezeichnung, against the discount-list table.
        /// </summary>
        public static string? GetRabattBezeichnung(Mandant man, int listeId)
        {
            const string sql = "select Bezeichnung from ELBELORRabattlisten where Mandant = @manId and ID = @listeId";
            return man.MainDevice.ExecuteScalar<string>(sql, new { manId = man.Id, listeId });
        }
        /// <summary>
        /// Joins the demand-causer rows to the purchase lines and their purchase documents, keeping
        /// the rows whose causer is this sales line and whose causer type is purchase demand. If
        /// several purchase lines match, only the first row the server returns is mapped.
        /// </summary>
        public static BedarfsdeckerDatailsItem GetBedarfsdeckerEinkaufDetails(Mandant man, BelegPosition pos)
        {
            StringBuilder sbSql = new StringBuilder();
            sbSql.Append("SELECT ebp.Position, eb.Belegjahr, eb.Belegnummer, eb.Belegart");
            sbSql.Append(" , ebp.Einzelpreis, eb.WKz");
            sbSql.Append(" FROM KHKEKBelegePositionenBedarfVerursacher ebpbv WITH(ReadUncommitted)");
            sbSql.Append(" INNER JOIN KHKEKBelegePositionen ebp WITH(ReadUncommitted)");
            sbSql.Append(" 	ON ebp.Mandant = ebpbv.Mandant AND ebp.BelPosID = ebpbv.BelPosID");
            sbSql.Append(" INNER JOIN KHKEKBelege eb WITH(ReadUncommitted)");
            sbSql.Append(" 	ON eb.Mandant = ebp.Mandant AND eb.BelID = ebp.BelID");
            sbSql.Append(" WHERE ebpbv.Mandant = @Mandant");
            sbSql.Append(" AND ebpbv.VerursacherID = @VerursacherID");
            sbSql.Append(" AND ebpbv.Verursachertyp = @Verursachertyp");
            var result = man.MainDevice.QueryFirstOrDefault<BedarfsdeckerDatailsItem>(sbSql.ToString(), new
            {
                Mandant = man.Id,
                VerursacherID = pos.Handle,
                Verursachertyp = Convert.ToInt32(DispositionBedarfsverursacher.EkBedarf),
            });
            return result;
        }
    }

    /// <summary>
    /// One purchase line as selected by GetBedarfsdeckerEinkaufDetails: its position, the year,
    /// number and type of its document, its unit price and the document's currency code.
    /// </summary>
    public class BedarfsdeckerDatailsItem
    {
        public int Position { get; set; }
        public short Belegjahr { get; set; }
        public int Belegnummer { get; set; }
        public string? Belegart { get; set; }
        public decimal Einzelpreis { get; set; }
        public string? Wkz { get; set; }
    }
}
