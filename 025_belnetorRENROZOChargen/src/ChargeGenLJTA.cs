/*
 * Builds a batch number from the fixed prefix "LJ", the three-digit day of the year of the batch
 * creation date, the last digit of its year and the machine number padded to two digits. The
 * number is written to chargeItem.Charge, and the same object is returned.
 */
using belnetor.Shared.Data;
using System.Collections.Generic;
using System.Data;

namespace belnetor.RENROZO.Chargen
{
    public class ChargeGenLJTA : IChargenummerGenerator
    {
        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            // Delegates with an empty cache list.
            return Generate(conn, transaction, manId, artikelItem, chargeItem, new List<belnetor.Shared.Data.ChargeItem>());
        }

        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, ChargeItem chargeItem, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {

            if (cacheChargenGenerated == null) cacheChargenGenerated = new List<belnetor.Shared.Data.ChargeItem>();
             
            string chPraefix = "LJ";

            string dayOfYear = chargeItem.ErstelltDatum.GetValueOrDefault().DayOfYear.ToString().PadLeft(3, '0');
            string year = chargeItem.ErstelltDatum.GetValueOrDefault().Year.ToString().Substring(3);
            string machNr = chargeItem.MaschinenNr.PadLeft(2, '0');
            // Example: created 5 Feb 2024 on machine "7" gives "LJ" + "036" + "4" + "07" =
            // "LJ036407". A machine number longer than two characters is kept whole, because
            // PadLeft never shortens.
            chargeItem.Charge = chPraefix + dayOfYear + year + machNr;
            return chargeItem;
        }
    }
}
