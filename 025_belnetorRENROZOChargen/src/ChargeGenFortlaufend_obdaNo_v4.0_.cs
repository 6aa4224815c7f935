/*
 * Builds the next free lot number for an article. Each pass takes a value from
 * ChargeDataFunctions.GetChargenTan under the key "Charge_" plus the article number. It wraps that
 * value in the article's prefix and suffix user fields. The loop repeats while the result already
 * exists in the database for the same article and variant, or appears in the caller's list of
 * numbers handed out earlier in the same run. The accepted number is written into the passed
 * charge, which is also returned.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using belnetor.Shared.Data;
using belnetor.Shared;
using belnetor.Sage100.Integration;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// liefert die nächst freie Chargennummer
    /// </summary>
    public class ChargeGenFortlaufend : IChargenummerGenerator
    {
        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, ChargeItem charge)
        {
            // Passing an empty list means only the database is checked for collisions.
            return Generate(conn, transaction, manId, artikel, charge, new List<belnetor.Shared.Data.ChargeItem>());
        }

        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, ChargeItem charge, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            string cghNr;
            if (cacheChargenGenerated == null)
                cacheChargenGenerated = new List<belnetor.Shared.Data.ChargeItem>();

            var clTanName = "Charge_" + artikel.Artikelnummer;

            var praefix = artikel.UserDefinedFields["USER_ChargennummerPraefix"].GetString();
            var suffix = artikel.UserDefinedFields["USER_ChargennummerSuffix"].GetString();

            do
            {

                cghNr = ChargeDataFunctions.GetChargenTan(conn, transaction, clTanName, manId, 1).ToString();
                // For example, prefix "A", value 17 and suffix "-X" give "A17-X"; if that is
                // taken, the loop asks for a new value.
                cghNr = praefix + cghNr + suffix;
            } while (ChargeDataFunctions.ChargeExists(conn, transaction, manId, artikel.Artikelnummer, charge.AuspraegungId, cghNr)
                || cacheChargenGenerated.Any(c =>
                {
                    return c.Artikel == artikel.Artikelnummer
                        && c.AuspraegungId == charge.AuspraegungId
                        && c.Charge == cghNr;
                }));
                
                
            charge.Charge = cghNr;

            return charge;
        }

    }
}
