/*
 * Computes a best-before date for a batch. It returns null when the article is marked as having no
 * best-before date. Otherwise it prefers the production order's last date, then a fixed template
 * date on the article. Failing both, it adds the larger of the minimum and maximum shelf life, in
 * the article's unit, to the creation date, and can then move the result to a weekday or a day of
 * the month. MhdGenMonatsendeStichtag15 also uses it as its base.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using System;
using System.Data;

namespace belnetor.RENROZO.Chargen
{
    public class MhdGenDefault : IMhdGenerator
    {
        public DateTime? Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            if (artikelItem == null) throw new ArgumentNullException(nameof(ArtikelItem));
            if (string.IsNullOrWhiteSpace(artikelItem.Artikelnummer)) throw new ArgumentNullException(nameof(artikelItem.Artikelnummer));
            //Kein MHD erstellen        
            if (artikelItem.UserDefinedFields["USER_IstChargeOhneMHD"].GetValue<bool>() == true) return null;
            //wenn Fertigungsauftrag ein MHD vorgibt dann die Sonderregel ignorieren
            DateTime? MhdFromFa = GetMhdFromFertigungsAuftrag(conn, transaction, manId, chargeItem);
            // A date from the production order takes precedence over every article rule, including
            // the template date.
            if (MhdFromFa != null) return MhdFromFa;

            //MHD Vorlage
            if (artikelItem.UserDefinedFields["USER_MHDVorlage"].GetValue<DateTime>().GetValueOrDefault().IsSageValidDateTime())
                return artikelItem.UserDefinedFields["USER_MHDVorlage"].GetValue<DateTime>();

            string einheit = artikelItem.UserDefinedFields["USER_MHDME"].GetString();

            int? mhdMin = artikelItem.UserDefinedFields["USER_MHD"].GetValue<int>();
            int? mhdMax = artikelItem.UserDefinedFields["USER_MHDMax"].GetValue<int>();


            // A zero or missing minimum, or a blank unit, means no best-before date.
            if (mhdMin.GetValueOrDefault() == 0) return null;

            if (string.IsNullOrWhiteSpace(einheit)) return null;

            // Takes the larger value: minimum 10 with maximum 14 gives 14, and a missing maximum
            // leaves 10.
            int zeitraum = Math.Max(mhdMin.GetValueOrDefault(), mhdMax.GetValueOrDefault());


            // A missing creation date makes DateTime.MinValue the starting point.
            var result = chargeItem.ErstelltDatum.GetValueOrDefault();

            // The unit codes are case-sensitive, and any other code throws. For example, "w" with
            // 2 from 1 March gives 15 March.
            switch (einheit)
            {
                case "n":
                    result = result.AddMinutes(zeitraum);
                    break;
                case "h":
                    result = result.AddHours(zeitraum);
                    break;
                case "d":
                    result = result.AddDays(zeitraum);
                    break;
                case "w":
                    result = result.AddDays(zeitraum * 7);
                    break;
                case "m":
                    result = result.AddMonths(zeitraum);
                    break;
                default:
                    throw new IndexOutOfRangeException($"ungültige Zeiteinheit '{einheit}'");
            }

            // The weekday rule is checked before the day-of-month rule, and only the first one set
            // applies. Since only values above 0 count, DayOfWeek 0 (Sunday) cannot be chosen.
            short weekDay = artikelItem.UserDefinedFields["USER_MHDaufWochentag"].GetValue<short>().GetValueOrDefault();
            if (weekDay > 0) return result.GetNextWeekDay((DayOfWeek)weekDay);

            short tagImMonat = artikelItem.UserDefinedFields["USER_MHDaufTagImMonat"].GetValue<short>().GetValueOrDefault();
            if (tagImMonat > 0) return result.GetNextTagDerMonat(tagImMonat);

            // The time of day is dropped only on this path.
            return result.Date;
        }

        /// <summary>
        /// soll aus den Auftragsdaten das MHD holen
        /// </summary>
        private static DateTime? GetMhdFromFertigungsAuftrag(IDbConnection conn, IDbTransaction transaction, short manId, ChargeItem chargeItem)
        {
            // The order id comes from the batch user field USER_FaBelID, not from the FaBelId
            // property.
            int faBelId = chargeItem.UserDefinedFields["USER_FaBelID"].GetValue<int>().GetValueOrDefault();
            //0 wäre auf dem Fertigungsstack desr Default-Wert.
            if (faBelId > 0)
            {
                DateTime? mhdfa = ChargeDataFunctions.GetFertigungsauftragLastMhd(conn, transaction, manId, faBelId);
                if (mhdfa.GetValueOrDefault().IsSageValidDateTime()) return mhdfa.GetValueOrDefault();
            }
            return null;
        }

    }
}
