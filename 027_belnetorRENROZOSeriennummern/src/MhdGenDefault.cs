/*
 * Determines the MHD for a serial number by trying sources in a fixed order and returning the
 * first hit. A flag on the article suppresses it entirely; otherwise the production order's last
 * MHD wins, then the article's template date, and last a date computed from the serial number's
 * creation date plus time units from the article's user fields. Only the computed date can be
 * moved onto a weekday or a day of the month.
 */
using belnetor.Shared;
using belnetor.Shared.Data;

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;

namespace belnetor.RENROZO.Seriennummern
{
    public class MhdGenDefault : IMhdGenerator
    {

        /// <summary>
        /// Throws for a missing article or article number; seriennummerItem must not be null,
        /// because its user fields and creation date are read.
        /// </summary>
        public DateTime? Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummerItem)
        {
            if (artikel == null)
                throw new ArgumentNullException(nameof(ArtikelItem));

            if (string.IsNullOrWhiteSpace(artikel.Artikelnummer))
                throw new ArgumentNullException("Artikelnummer");

            // Flag das signalisiert das Seriennummern keinen MHD haben
            if (artikel.UserDefinedFields[nameof(ArtikelUdf.USER_IstSeriennummerOhneMHD)].GetValue<bool>() == true)
                return null;

            // Mhd auf Fertigungsauftrag soll verwendet werden
            DateTime? mhd = GetMhdFromFertigungsAuftrag(conn, transaction, manId, seriennummerItem);

            if (mhd != null)
                return mhd;

            // Mhd am Artikel gesetzt
            DateTime? vorlageMhd = artikel.UserDefinedFields[nameof(ArtikelUdf.USER_SeriennummerMHDVorlage)].GetValue<DateTime>();
            // The template date counts only if it passes IsSageValidDateTime; otherwise the
            // computation below runs.
            if (vorlageMhd.GetValueOrDefault().IsSageValidDateTime())
                return artikel.UserDefinedFields[nameof(ArtikelUdf.USER_SeriennummerMHDVorlage)].GetValue<DateTime>();

            string me = artikel.UserDefinedFields[nameof(ArtikelUdf.USER_SeriennummerMHDME)].GetString();
            int? mhdZeitbasis = artikel.UserDefinedFields[nameof(ArtikelUdf.USER_SeriennummerMHD)].GetValue<Int32>();
            int? mhdMax = artikel.UserDefinedFields[nameof(ArtikelUdf.USER_SeriennummerMHDMax)].GetValue<Int32>();

            // Without a base count or a unit, the article has no computed MHD.
            if (mhdZeitbasis.GetValueOrDefault() == 0 || String.IsNullOrWhiteSpace(me))
            {
                mhd = null;
                return mhd;
            }

            // Example: base 10 and maximum 14 give 14 units.
            int zeiteinheiten = Math.Max(mhdZeitbasis.GetValueOrDefault(), mhdMax.GetValueOrDefault());
            // A null creation date becomes default(DateTime) on the next line.
            mhd = seriennummerItem.ErstelltDatum;
            DateTime tmp = mhd.GetValueOrDefault();
            // Example: created 10 Jan 08:30 with unit w and 2 units gives 24 Jan 08:30; any unit
            // code other than n, h, d, w or m throws.
            switch (me)
            {
                case "n":
                    tmp = tmp.AddMinutes(zeiteinheiten);
                    break;
                case "h":
                    tmp = tmp.AddHours(zeiteinheiten);
                    break;
                case "d":
                    tmp = tmp.AddDays(zeiteinheiten);
                    break;
                case "w":
                    tmp = tmp.AddDays(zeiteinheiten * 7);
                    break;
                case "m":
                    tmp = tmp.AddMonths(zeiteinheiten);
                    break;
                default:
                    throw new IndexOutOfRangeException($"ungültige Zeiteinheit '{me}'");
            }

            // A weekday takes priority over a day of the month; 0 means unset, and 1 casts to
            // Monday.
            short wochentag = artikel.UserDefinedFields[nameof(ArtikelUdf.USER_SeriennummerMHDaufWochentag)].GetValue<Int16>().GetValueOrDefault();
            if (wochentag > 0)
                return tmp.GetNextWeekDay((DayOfWeek)wochentag);

            short tag = artikel.UserDefinedFields[nameof(ArtikelUdf.USER_SeriennummerMHDaufTagImMonat)].GetValue<Int16>().GetValueOrDefault();
            if (tag > 0)
                return tmp.GetNextTagDerMonat(tag);

            // Only this path explicitly drops the time part.
            return tmp.Date;
        }

        /// <summary>
        /// A FaBelID of 0 or a missing one skips the query, and a stored date that fails
        /// IsSageValidDateTime yields null.
        /// </summary>
        private static DateTime? GetMhdFromFertigungsAuftrag(IDbConnection conn, IDbTransaction transaction, short manId, SeriennummerItem seriennummerItem)
        {
            int faBelId = seriennummerItem.UserDefinedFields[nameof(SeriennummerUdf.USER_FaBelID)].GetValue<Int32>().GetValueOrDefault();
            if (faBelId > 0)
            {
                DateTime? mhdFertigungsauftrag = SeriennummerDataFunctions.GetFertigungsauftragLastMhd(conn, transaction, manId, faBelId);
                if (mhdFertigungsauftrag.GetValueOrDefault().IsSageValidDateTime())
                    return mhdFertigungsauftrag.GetValueOrDefault();
            }

            return null;
        }

    }
}
