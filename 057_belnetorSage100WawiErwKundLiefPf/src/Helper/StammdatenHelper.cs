/*
 * Runs parameterised SQL through the client's MainDevice against price and customer tables, and
 * every query is filtered by the client's Mandant id. Some helpers read values, such as the number
 * of price decimals or a stored special price and reference, and two check for existence. The rest
 * write customer article prices. ArtikelKundenDataExists uses the same key as Update's WHERE
 * clause (Mandant, Artikelnummer, AuspraegungID, Kunde). It therefore shows whether Update would
 * touch a row or whether Insert is needed.
 */
using System;
using belnetor.ErwKundLiefPflege.ErwPreiserfassung;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Resources = belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.Properties.Resources;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.ErwPreiserfassung.Helper
{
    public static class StammdatenHelper
    {
        /// <summary>
        /// With preislisteId 0 the article's own price decimals are returned; otherwise the price
        /// list row is joined to its currency by Wkz and a stored value of 255 is replaced by the
        /// currency's Nks, e.g. list value 255 with Nks 3 gives 3, and ISNULL turns a missing row
        /// or null into 2.
        /// </summary>
        public static short GetDezimalstellenPreis(Mandant man, string artikelnummer, int preislisteId)
        {
            const string sql = @"SELECT ISNULL(CASE WHEN @preislisteId = 0
            THEN(SELECT TOP 1 ELBELORArtikel.DezimalstellenPreis FROM ELBELORArtikel WITH(READUNCOMMITTED) WHERE ELBELORArtikel.Mandant = @Mandant AND ELBELORArtikel.Artikelnummer = @artikelnummer)
            ELSE (SELECT TOP 1 CASE WHEN p.DezimalstellenPreis = 255 THEN w.Nks ELSE p.DezimalstellenPreis END FROM ELBELORWaehrungen w WITH(READUNCOMMITTED) INNER JOIN ELBELORPreislisten p WITH(READUNCOMMITTED) ON p.Wkz = w.Wkz
            WHERE p.Mandant = @Mandant AND p.Id = @preislisteId)
            END, 2) AS DezimalstellenPreis";
            return man.MainDevice.QueryFirstOrDefault<short>(sql, new {Mandant = man.Id, artikelnummer, preislisteId});
        }

        /// <summary>
        /// Reads the unit price of one special-price row identified by Mandant, article number, ID
        /// and account.
        /// </summary>
        public static decimal GetOldSonderPreis(Mandant man, string artikelnummer, string kto, int id)
        {
            const string sql =
                "SELECT Einzelpreis FROM abaErwPreiserfassungSonderpreise WHERE Mandant = @Mandant AND Artikelnummer = @artikelnummer AND ID = @id and Kto = @kto";
            return man.MainDevice.QueryFirstOrDefault<decimal>(sql,
                new {Mandant = man.Id, artikelnummer = artikelnummer, id = id, kto = kto});
        }

        /// <summary>
        /// Uses the same four-part key as GetOldSonderPreis but returns the stored Referenz instead
        /// of the price.
        /// </summary>
        public static string GetOldReferenz(Mandant man, string artikelnummer, string kto, int id)
        {
            const string sql =
                "SELECT Referenz FROM abaErwPreiserfassungSonderpreise WHERE Mandant = @Mandant AND Artikelnummer = @artikelnummer and ID = @id and Kto = @kto";
            return man.MainDevice.QueryFirstOrDefault<string>(sql,
                new {Mandant = man.Id, artikelnummer = artikelnummer, id = id, kto = kto});
        }

        /// <summary>
        /// Sets unit price and reference number on the customer article row for this client,
        /// customer, article and variant; the anonymous object's property names supply the SQL
        /// placeholders, and the result of Execute is returned cast to decimal.
        /// </summary>
        public static decimal Update(Mandant man, string artikelnummer, string kto, string auspraegungId,
            decimal einzelpreis, string referenz)
        {
            const string sql =
                "UPDATE ELBELORArtikelKunden SET Einzelpreis = @einzelpreis, Referenznummer = @ReferenzNr WHERE Mandant = @mandant and Kunde= @Kto and Artikelnummer = @Artikelnummer and AuspraegungID = @auspraegungId";
            var parameters = new
            {
                mandant = man.Id,
                Kto = kto,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                Einzelpreis = einzelpreis,
                ReferenzNr = referenz
            };
            return (decimal) man.MainDevice.Execute(sql, parameters);
        }
        
        /// <summary>
        /// Creates the customer article row that Update targets, filling the same six columns from
        /// the same parameter set, and returns Execute's result cast to decimal.
        /// </summary>
        public static decimal Insert(Mandant man, string artikelnummer, string kto, string ausprId,
            decimal einzelpreis, string referenz)
        {
            const string sqlInsert =
                "INSERT INTO ELBELORArtikelKunden(Einzelpreis, Referenznummer, Mandant, Kunde, Artikelnummer, AuspraegungID) VALUES (@Einzelpreis, @ReferenzNr, @Mandant, @Kto, @Artikelnummer, @AuspraegungID);";
            var parameters = new
            {
                mandant = man.Id,
                Kto = kto,
                Artikelnummer = artikelnummer,
                AuspraegungID = ausprId,
                Einzelpreis = einzelpreis,
                ReferenzNr = referenz
            };
            return (decimal) man.MainDevice.Execute(sqlInsert, parameters);
        }
        
        /// <summary>
        /// SELECT TOP 1 1 yields a single 1 when a matching customer article row exists, which
        /// becomes true; with no row the default of bool is returned.
        /// </summary>
        public static bool ArtikelKundenDataExists(Mandant man, string artikelnummer, string kto, string auspraegungId)
        {
            String sqlExistenz =
                "SELECT TOP 1 1 FROM ELBELORArtikelKunden WHERE Mandant = @mandant AND Artikelnummer = @artikelnummer AND AuspraegungID = @auspraegungId AND Kunde = @kto";
            return man.MainDevice.QueryFirstOrDefault<bool>(sqlExistenz,
                new {mandant = man.Id, Artikelnummer = artikelnummer, AuspraegungID = auspraegungId, Kto = kto});
        }
        
        /// <summary>
        /// Returns true only when the account exists for this client with KtoArt 'D'.
        /// </summary>
        public static bool CheckKtoArtKunde(Mandant man, string kto)
        {
            const string sql =
                "SELECT TOP 1 1 FROM ELBELORKontokorrent WHERE Mandant = @mandant and Kto = @kto and KtoArt = 'D'";
            return man.MainDevice.QueryFirstOrDefault<bool>(sql, new {mandant = man.Id, Kto = kto});
        }
    }
}
