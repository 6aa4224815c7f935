/*
 * Turns a template into a batch number by replacing braced placeholders with parts of a base date,
 * the shift, the production order id, the machine number, DateFunctions.ManJahr and stored
 * counters. It then evaluates bracketed arithmetic with NCalc, wraps a prefix and suffix around
 * the result, and finally resolves {Zaehler} to the lowest number not already taken. Under the
 * Gemeinsam rule the prefix and suffix, and with client property value 4 also the template, come
 * from client-wide properties; otherwise they come from article user fields. The list passed to
 * Generate replaces the instance field, which ReplaceZaehler searches before the database.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration;
using NCalc;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using System.Transactions;



namespace belnetor.RENROZO.Chargen
{
    public class ChargeGenPlatzHalter : IChargenummerGenerator
    {

        /// <summary>
        /// Batch numbers that count as taken before the database is asked. Code in this class only
        /// reads this list and never adds to it; any non-null list given to Generate replaces it.
        /// </summary>
        private List<belnetor.Shared.Data.ChargeItem> _cacheChargenGenerated = new List<belnetor.Shared.Data.ChargeItem>();

        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            // Passes a fresh empty list, which then replaces the field, so only the database
            // decides which {Zaehler} values are taken.
            return Generate(conn, transaction, manId, artikelItem, chargeItem, new List<belnetor.Shared.Data.ChargeItem>());
        }

        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, ChargeItem chargeItem, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            // A null list keeps whatever the field already held, either from an earlier call on
            // this instance or the initial empty list.
            if (cacheChargenGenerated != null) _cacheChargenGenerated = cacheChargenGenerated;
            ChargennummerRegeln chregel;
            // If the user field text does not parse, TryParse leaves chregel at the enum's default
            // value.
            Enum.TryParse(artikel.UserDefinedFields["USER_ChargennummerRegel"].Value.ToString(), out chregel);
            string chNummerSchema = artikel.UserDefinedFields["USER_ChargenSonderregel"].Value.ToString();

            // Only when the client property reads 4 (0 when unset) does Gemeinsam switch to the
            // central template. Otherwise the article's special-rule template is used even under
            // Gemeinsam.
            if (chregel == ChargennummerRegeln.Gemeinsam && MandantPropertyManager.GetShortValue(conn, transaction, manId, (int)eProperty.NoCommonChageClassname, (short)0) == 4)
            {
                chNummerSchema = MandantPropertyManager.GetValue(conn, transaction, manId, (int)eProperty.ChargenKlasseZentral, (string)null);
            }


            List<String> monatsBuchstaben = new List<string>() { "A", "B", "C", "D", "E", "F", "G", "H", "J", "K", "L", "M" };

            // Every date placeholder uses this base date, looked up for the production order id,
            // rather than the batch creation date.
            DateTime grundlageDatum = ChargeDataFunctions.GrundlageDatum(conn, transaction, manId, chargeItem.FaBelId);
            // A null template yields an empty body, leaving only the prefix and suffix.
            string chNummer = chNummerSchema ?? "";

            #region Grundlogik
            // The closing braces keep tokens apart, so "{YY}" is never found inside "{YYYY}". For
            // 2024: {YYYY}=2024, {YY}=24, {Y}=4, {--Y-}=2 (third digit).
            chNummer = chNummer.Replace("{YYYY}", grundlageDatum.Year.ToString());
            chNummer = chNummer.Replace("{YY}", grundlageDatum.Year.ToString().Substring(2));
            chNummer = chNummer.Replace("{Y}", grundlageDatum.Year.ToString().Substring(3));
            chNummer = chNummer.Replace("{--Y-}", grundlageDatum.Year.ToString().Substring(2, 1));
            // Month and weekday names follow the current culture.
            chNummer = chNummer.Replace("{MMMM}", grundlageDatum.ToString("MMMM"));
            chNummer = chNummer.Replace("{MMM}", grundlageDatum.ToString("MMM"));
            chNummer = chNummer.Replace("{MM}", grundlageDatum.ToString("MM"));
            chNummer = chNummer.Replace("{TTT}", grundlageDatum.ToString("dddd"));
            chNummer = chNummer.Replace("{TT}", grundlageDatum.ToString("ddd"));
            // Formatting the DayOfWeek enum with "d" gives its number, Sunday 0 through Saturday
            // 6.
            chNummer = chNummer.Replace("{T}", grundlageDatum.DayOfWeek.ToString("d"));
            chNummer = chNummer.Replace("{DD}", grundlageDatum.ToString("dd"));
            // Last digit of the two-digit day: both the 5th and the 25th give "5".
            chNummer = chNummer.Replace("{D}", grundlageDatum.ToString("dd").Substring(1, 1));
            // Week number with weeks starting Monday and week 1 being the first week with at least
            // four days in the year, from the current culture's calendar, always two digits. For
            // example, 1 Jan 2024 (a Monday) gives "01".
            String Kalenderwoche = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(grundlageDatum, System.Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday).ToString("00");
            chNummer = chNummer.Replace("{W}", Kalenderwoche);
            // Day of the year as three digits: 5 Feb gives "036".
            string DayOfYear = grundlageDatum.DayOfYear.ToString("000");
            chNummer = chNummer.Replace("{JJJ}", DayOfYear);
            // {hh} is filled in 24-hour form, so 13:05 gives "13".
            chNummer = chNummer.Replace("{hh}", grundlageDatum.ToString("HH"));
            chNummer = chNummer.Replace("{mm}", grundlageDatum.ToString("mm"));
            chNummer = chNummer.Replace("{ss}", grundlageDatum.ToString("ss"));

            //„{S}“ wird durch die letzte Stelle der Schichtnummer ersetzt
            string schicht = chargeItem.Schichtnummer.GetValueOrDefault().ToString();
            // Only the last digit of the shift is used: shift 12 gives "2", and a missing shift
            // gives "0".
            schicht = schicht.Substring(schicht.Length - 1);
            chNummer = chNummer.Replace("{S}", schicht);
            // {FA} is removed when the production order id is null or 0.
            if (chargeItem.FaBelId.GetValueOrDefault() != 0)
            {
                chNummer = chNummer.Replace("{FA}", chargeItem.FaBelId.GetValueOrDefault().ToString());
            }
            else
            {
                chNummer = chNummer.Replace("{FA}", "");
            }
            // The four widths pad the machine number to at least 1 to 4 digits without cutting it:
            // "7" gives {AA}=07 and {AAA}=007. A null machine number empties all four tokens.
            chNummer = chNummer.Replace("{A}", chargeItem.MaschinenNr == null ? "" : chargeItem.MaschinenNr.PadLeft(1, '0'));
            chNummer = chNummer.Replace("{AA}", chargeItem.MaschinenNr == null ? "" : chargeItem.MaschinenNr?.PadLeft(2, '0'));
            chNummer = chNummer.Replace("{AAA}", chargeItem.MaschinenNr == null ? "" : chargeItem.MaschinenNr?.PadLeft(3, '0'));
            chNummer = chNummer.Replace("{AAAA}", chargeItem.MaschinenNr == null ? "" : chargeItem.MaschinenNr?.PadLeft(4, '0'));
            // {GJ2} takes the characters after the first two of DateFunctions.ManJahr, and {GJ4}
            // takes the whole value.
            chNummer = chNummer.Replace("{GJ2}", DateFunctions.ManJahr.ToString().Substring(2));
            chNummer = chNummer.Replace("{GJ4}", DateFunctions.ManJahr.ToString());
            // September is month 9, which is index 8, so it gives "J".
            chNummer = chNummer.Replace("{MonAlpha}", monatsBuchstaben[grundlageDatum.Month - 1]);
            

            //Laufende Nummer „{lfdNr#}“ wird durch den vorgegebenen Laufnummer ersetzt. Die Zahl hinter {lfdNr} gibt die Anzahl der Stellen inkl. führender Nullen vor (bspw. {lfdNr4} würde zu 0001;0002 etc. führen)
            if (chNummer.Contains("{lfdNr"))
            {
                // begin points just past the six characters of "{lfdNr", and end points to the
                // next "}". The text between them is the width, so "{lfdNr4}" gives 4.
                var begin = chNummer.IndexOf("{lfdNr") + 6;
                var end = chNummer.IndexOf("}", begin - 6);
                int length;
                int.TryParse(chNummer.Substring(begin, (end - begin)), out length);
                // Under Gemeinsam, every article shares one counter key; otherwise each article
                // number has its own key.
                string tanIdName = chregel == ChargennummerRegeln.Gemeinsam ? "Charge_*" : "Charge_LFD_" + artikel.Artikelnummer;

                var tanCounterValue = ChargeDataFunctions.GetChargenTan(conn, transaction, tanIdName, manId, 1);
                // Counters longer than the width keep only their last digits, and shorter ones are
                // zero-padded. With width 4, 12345 becomes "2345" and 7 becomes "0007".
                string tmpCounter = tanCounterValue.ToString().Length > length ? tanCounterValue.ToString().Substring(tanCounterValue.ToString().Length - length, length) : tanCounterValue.ToString();
                // The token is rebuilt from the parsed width, and every occurrence of it receives
                // the same value.
                chNummer = chNummer.Replace(string.Format("{{lfdNr{0}}}", length), tmpCounter.PadLeft(length, '0'));
            }



            //„{MonLfdNr#}“ wird wie folgt ersetzt: Nach der Berechnung des Monats wird für die Berechnung der laufenden Nummer der monatliche Counter genutzt.(bspw. {MonLfdNr4} würde zu 0001;0002 etc. führen)
            if (chNummer.Contains("{MonLfdNr"))
            {
                // Same parsing as above, with the nine characters of "{MonLfdNr".
                var begin = chNummer.IndexOf("{MonLfdNr") + 9;
                var end = chNummer.IndexOf("}", begin - 9);
                int length;
                int.TryParse(chNummer.Substring(begin, (end - begin)), out length);
                string tanIdName;
                if (chregel == ChargennummerRegeln.Gemeinsam)
                {
                    // The key also contains the period that Date2Periode returns for the base
                    // date, so each period has its own counter. Under Gemeinsam it is shared
                    // across articles; otherwise it is per article.
                    tanIdName = $"{"Charge_"}{DateFunctions.Date2Periode(conn, transaction, manId, grundlageDatum)}_{"*"}";
                }
                else
                {
                    tanIdName = $"{"Charge_LFD_"}{DateFunctions.Date2Periode(conn, transaction, manId, grundlageDatum)}_{artikel.Artikelnummer}";
                }

                var tanCounterValue = ChargeDataFunctions.GetChargenTan(conn, transaction, tanIdName, manId, 1);
                string tmpCounter = tanCounterValue.ToString().Length > length ? tanCounterValue.ToString().Substring(tanCounterValue.ToString().Length - length, length) : tanCounterValue.ToString();
                // Unlike the lfdNr case, the token text is replaced exactly as written, from "{"
                // to "}".
                chNummer = chNummer.Replace(chNummer.Substring(begin - 9, end - begin + 10), tmpCounter.PadLeft(length, '0'));
            }


            //            Ist in einer Formel ein „[“ und ein „]“ enthalten wird die Formel zwischen diesen Zeichen 
            //berechnet (bspw. [1+10/2])
            while (chNummer.Contains("[") && chNummer.Contains("]"))
            {
                // Takes the text between the first "[" and the first "]". "AB[1+10/2]" evaluates
                // to 6, giving "AB6". Each pass removes one pair until no pair is left.
                var val = chNummer.Substring(chNummer.IndexOf("[") + 1, ((chNummer.IndexOf("]") - chNummer.IndexOf("[")) - 1));
                var valReplace = "[" + val + "]";
                var ex = new Expression(val);
                chNummer = chNummer.Replace(valReplace.ToString(), ex.Evaluate().ToString());
            }
            #endregion

            // The prefix and suffix are added before {Zaehler} is resolved, so a {Zaehler} inside
            // them is also handled, and the uniqueness check covers the full number.
            if (chregel == ChargennummerRegeln.Gemeinsam)
            {
                // Central prefix and suffix are client properties, and a missing value counts as
                // empty.
                string chPraefix = MandantPropertyManager.GetValue(conn, transaction, manId, (int)eProperty.ChargenPrefixZentral, (string)null);
                chPraefix = chPraefix ?? "";
                string chSuffix = MandantPropertyManager.GetValue(conn, transaction, manId, (int)eProperty.ChargenSuffixZentral, (string)null);
                chSuffix = chSuffix ?? "";
                chNummer = chPraefix + chNummer + chSuffix;
            }
            else
            {
                // Otherwise the prefix and suffix come from the article's user fields.
                string chPraefix = artikel.UserDefinedFields["USER_ChargennummerPraefix"].Value.ToString();
                chPraefix = chPraefix ?? "";
                string chSuffix = artikel.UserDefinedFields["USER_ChargennummerSuffix"].Value.ToString();
                chSuffix = chSuffix ?? "";
                chNummer = chPraefix + chNummer + chSuffix;
            }

            //Ermittelt den Replacement-Wert von {Zaehler}
            //Eine Zahl hinter "{Zaehler" gibt die Anzahl der Stellen inkl. führender Nullen vor
            if (chNummer.Contains("{Zaehler"))
            {
                // A plain "{Zaehler}" means width 1.
                int zaehlerLength = 1;

                // For "{Zaehler4}", width 4 is read and the token is rewritten so that
                // ReplaceZaehler can find it by that width.
                if (!chNummer.Contains("{Zaehler}"))
                {
                    int begin = chNummer.IndexOf("{Zaehler") + 8;
                    int end = chNummer.IndexOf("}", begin - 8);
                    int.TryParse(chNummer.Substring(begin, (end - begin)), out zaehlerLength);
                    // A width written with a leading zero or blank ("{Zaehler04}") is written as parsed.
                    chNummer = chNummer.Replace(chNummer.Substring(begin - 8, end - begin + 9), "{Zaehler" + zaehlerLength + "}");
                }
                // The width becomes a zero format string: width 4 gives "0000", so counter 7 is
                // written as "0007".
                chNummer = ReplaceZaehler(conn, transaction, manId, artikel, chargeItem, chregel, chNummer, new String('0', zaehlerLength));
            }


            chargeItem.Charge = chNummer;
            return chargeItem;
        }
        
        /// <summary>
        /// Ermittelt den Replacement-Wert von {Zaehler}
        /// </summary>
        private string ReplaceZaehler(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, ChargeItem charge, ChargennummerRegeln chargennummerRegel, string chNummer, string zaehlerFormat)
        {
            //Wenn der Platzhalter nicht enthalten ist dann Abbruch der Methode, und Rückgabe des Parameters
            if (!chNummer.Contains("{Zaehler")) return chNummer;

            // formatEnding is the width as text, so "0000" gives "4" and removes "{Zaehler4}".
            string formatEnding = string.IsNullOrWhiteSpace(zaehlerFormat) ? "" : zaehlerFormat.Length.ToString(); 
            chNummer = chNummer.Replace("{Zaehler{0}}".Replace("{0}", formatEnding), "");
            // Both token forms are deleted, and the counter is then appended at the end rather
            // than where the token stood. "AB{Zaehler2}CD" becomes "ABCD01".
            chNummer = chNummer.Replace("{Zaehler}", "");
            // Counting starts at 1 and rises by one per taken number. The format sets a minimum
            // width, so "0" still yields "10".
            int counter = 1;


            while (true)
            {
                string chTemp = chNummer + counter.ToString(zaehlerFormat);
                // Under Gemeinsam, any cached batch with the same text blocks the number.
                // Otherwise only one with the same article and AuspraegungId does.
                bool chargeExists = _cacheChargenGenerated.Exists(c => (chargennummerRegel == ChargennummerRegeln.Gemeinsam || (c.Artikel == artikel.Artikelnummer && c.AuspraegungId == charge.AuspraegungId)) && c.Charge == chTemp);
                if (chargeExists)
                {
                    counter++;
                    continue;
                }
                // The database check uses the same scope: client-wide under Gemeinsam, or per
                // article and variant.
                if (chargennummerRegel == ChargennummerRegeln.Gemeinsam)
                    chargeExists = ChargeDataFunctions.ChargeExists(conn, transaction, manId, chTemp);
                else
                    chargeExists = ChargeDataFunctions.ChargeExists(conn, transaction, manId, artikel.Artikelnummer, charge.AuspraegungId, chTemp);

                if (chargeExists)
                {
                    counter++;
                }
                else
                {
                    // The first number that is neither cached nor stored becomes the result.
                    chNummer = chTemp;
                    break;
                }
            }

            return chNummer;
        }








    }
}
