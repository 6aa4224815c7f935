/*
 * Builds a purely numeric batch number from the machine number padded to two digits, the last
 * digit of the creation year, the three-digit day of the year and the creation time as hours and
 * minutes. The number is stored in chargeItem.Charge, and that object is returned. Unlike the
 * other fixed generators, it has no letter prefix and puts the machine number first.
 */
using System.Collections.Generic;
using System.Data;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Chargen
{
    public class ChargeGenLJTU : IChargenummerGenerator
    {
        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            // Delegates with an empty cache list.
            return Generate(conn, transaction, manId, artikelItem, chargeItem, new List<belnetor.Shared.Data.ChargeItem>());
        }
        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            if (cacheChargenGenerated == null) cacheChargenGenerated = new List<belnetor.Shared.Data.ChargeItem>();
            string maschienenNrPadded = chargeItem.MaschinenNr.PadLeft(2, '0');
            string year = chargeItem.ErstelltDatum.GetValueOrDefault().Year.ToString().Substring(3);
            string dayOfYear = chargeItem.ErstelltDatum.GetValueOrDefault().DayOfYear.ToString().PadLeft(3, '0');
            // "HH" is the 24-hour clock, so 01:05 gives "0105" and 13:05 gives "1305".
            string minute = chargeItem.ErstelltDatum.GetValueOrDefault().ToString("HHmm");

            // Example: machine "7", created 5 Feb 2024 at 13:05, gives "07" + "4" + "036" + "1305"
            // = "0740361305".
            chargeItem.Charge = maschienenNrPadded + year + dayOfYear + minute;
            return chargeItem;
        }
    }
}
