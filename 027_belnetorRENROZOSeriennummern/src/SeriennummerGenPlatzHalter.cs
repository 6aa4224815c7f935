/*
 * Builds serial numbers from a text mask whose placeholders are filled from a base date, the
 * item's shift, order id and machine number, the fiscal year and database counters. For each
 * serial the mask is expanded in a fixed order: date tokens, item tokens, running counters,
 * bracketed NCalc expressions, then prefix and suffix, and last a {Zaehler} counter. The article's
 * rule field decides whether counters, the mask and prefix settings come from company level and
 * are shared, or are per article. Each generated item is added to a batch list that later
 * duplicate checks read.
 */
using belnetor.Sage100.Integration;
using belnetor.Shared;
using belnetor.Shared.Data;
using NCalc;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.RENROZO.Seriennummern
{
	/// <summary>
	/// Serialnumber Generator to create serialnumbers from masks with placeholders.
	/// </summary>
	public class SeriennummerGenPlatzHalter : ISeriennummerGenerator
	{
		/// <summary>
		/// After each Generate call this field points to the caller's list, so ReplaceZaehler sees
		/// every serial of the batch, including those made earlier in the same loop.
		/// </summary>
		private List<belnetor.Shared.Data.SeriennummerItem> _cacheSeriennummernGenerated = new List<belnetor.Shared.Data.SeriennummerItem>();

		public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern)
		{
			return Generate(conn, transaction, manId, artikel, seriennummer, anzahlSeriennummern, new List<belnetor.Shared.Data.SeriennummerItem>());
		}

		/// <summary>
		/// Generates seriennummers from the placeholder mask.
		/// </summary>
		public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern, List<belnetor.Shared.Data.SeriennummerItem> cacheSeriennummernGenerated)
		{
            if (anzahlSeriennummern == 0) anzahlSeriennummern = 1;
            if (cacheSeriennummernGenerated == null) cacheSeriennummernGenerated = new List<belnetor.Shared.Data.SeriennummerItem>();

            if (cacheSeriennummernGenerated != null) _cacheSeriennummernGenerated = cacheSeriennummernGenerated;
			var result = new List<SeriennummerItem>();
			SeriennummerRegeln parsedSeriennummerRegel;
			// A failed parse leaves the enum's default value; the return value is not checked.
			Enum.TryParse(artikel.UserDefinedFields["USER_SeriennummerRegel"].Value.ToString(), out parsedSeriennummerRegel);
			var chNummer = artikel.UserDefinedFields["USER_SeriennummerSonderregel"].Value.ToString();

            // Check, ob bei Regelset "LNR Gemeinsam" die Formatierung schon definiert ist
            // Wenn nein, dann kommt die User Defined Formatierung zum Tragen
            if (parsedSeriennummerRegel == SeriennummerRegeln.Gemeinsam)
            {
                // Under the shared rule, the company-level mask replaces the article mask only
                // when the company setting, read with default 0, equals Platzhalter.
                if (MandantPropertyManager.GetShortValue(conn, transaction, manId, 250209233, 0) == (short)SeriennummerTypen.Platzhalter)
                {
                    chNummer = MandantPropertyManager.GetValue(conn, transaction, manId, 250209232);
                }
            }

            // Monatsbuchstaben für {MonAlpha}
            List<string> MonthCharArray = new List<string>() { "A", "B", "C", "D", "E", "F", "G", "H", "J", "K", "L", "M" };


            // The base date is read once for the whole call, so every serial in the batch gets the
            // same date tokens.
            DateTime grundlageDatum = SeriennummerDataFunctions.GrundlageDatum(conn, transaction, manId, seriennummer.FaBelId);
			for (int i = 0; i < anzahlSeriennummern; i++)
			{
				var result2 = chNummer ?? "";
				// Example for the year 2024: {YYYY} gives 2024, {YY} gives 24, {Y} gives 4 and
				// {--Y-} gives 2.
				result2 = result2.Replace("{YYYY}", grundlageDatum.Year.ToString());
				result2 = result2.Replace("{YY}", grundlageDatum.Year.ToString().Substring(2));
				result2 = result2.Replace("{Y}", grundlageDatum.Year.ToString().Substring(3));
				result2 = result2.Replace("{--Y-}", grundlageDatum.Year.ToString().Substring(2, 1));
				// Month and day names follow the current culture.
				result2 = result2.Replace("{MMMM}", grundlageDatum.ToString("MMMM"));
				result2 = result2.Replace("{MMM}", grundlageDatum.ToString("MMM"));
				result2 = result2.Replace("{MM}", grundlageDatum.ToString("MM"));
				result2 = result2.Replace("{TTT}", grundlageDatum.ToString("dddd"));
				result2 = result2.Replace("{TT}", grundlageDatum.ToString("ddd"));
				// {T} is the day-of-week number, from Sunday 0 to Saturday 6.
				result2 = result2.Replace("{T}", grundlageDatum.DayOfWeek.ToString("d"));
				result2 = result2.Replace("{DD}", grundlageDatum.ToString("dd"));
				// {D} is the last digit of the two-digit day, so the 17th gives 7.
				result2 = result2.Replace("{D}", grundlageDatum.ToString("dd").Substring(1, 1));
                // Week number using weeks that start on Monday, where the first week holds at
                // least four days of the year, written with two digits.
                string weekOfYear = System.Globalization.CultureInfo.CurrentCulture
                    .Calendar.GetWeekOfYear(grundlageDatum,
                    System.Globalization.CalendarWeekRule.FirstFourDayWeek,
                    DayOfWeek.Monday).ToString("00");
                result2 = result2.Replace("{W}", weekOfYear);
				// Day of the year with three digits: 1 February gives 032.
				string jJJ = grundlageDatum.DayOfYear.ToString("000");
				result2 = result2.Replace("{JJJ}", jJJ);
				result2 = result2.Replace("{hh}", grundlageDatum.ToString("HH"));
				result2 = result2.Replace("{mm}", grundlageDatum.ToString("mm"));
				result2 = result2.Replace("{ss}", grundlageDatum.ToString("ss"));
                // {S} is the last digit of the shift number. A missing shift gives 0, and shift 12
                // gives 2.
                string rw = seriennummer.Schichtnummer.GetValueOrDefault().ToString();
                rw = rw.Substring(rw.Length - 1);
                result2 = result2.Replace("{S}", rw);
                if (seriennummer.FaBelId.GetValueOrDefault() != 0) {
					result2 = result2.Replace("{FA}", seriennummer.FaBelId.GetValueOrDefault().ToString());
				}
				else {
					result2 = result2.Replace("{FA}", "");
				}
				// PadLeft only pads shorter values, so a longer machine number stays whole.
				// Machine "7" gives 7, 07, 007 and 0007.
				result2 = result2.Replace("{A}", ((seriennummer.MaschinenNr == null) ? "" : seriennummer.MaschinenNr.PadLeft(1, '0')));
				result2 = result2.Replace("{AA}", ((seriennummer.MaschinenNr == null) ? "" : seriennummer.MaschinenNr?.PadLeft(2, '0')));
				result2 = result2.Replace("{AAA}", ((seriennummer.MaschinenNr == null) ? "" : seriennummer.MaschinenNr?.PadLeft(3, '0')));
				result2 = result2.Replace("{AAAA}", ((seriennummer.MaschinenNr == null) ? "" : seriennummer.MaschinenNr?.PadLeft(4, '0')));
				result2 = result2.Replace("{GJ2}", DateFunctions.ManJahr.ToString().Substring(2));
				result2 = result2.Replace("{GJ4}", DateFunctions.ManJahr.ToString());
                result2 = result2.Replace("{MonAlpha}", MonthCharArray[grundlageDatum.Month - 1]);
                //fieldAreas anwenden
                if (result2.Contains("{lfdNr"))
				{
					// The digit count is the text between "{lfdNr" and the next "}"; text that is
					// not a number gives 0. Only the first such token is handled.
					var startIndex_lfdNr = result2.IndexOf("{lfdNr") + 6;
					var endIndex_lfdNr = result2.IndexOf("}", startIndex_lfdNr - 6);
					int numberDigits_lfdNr;
					int.TryParse(result2.Substring(startIndex_lfdNr, endIndex_lfdNr - startIndex_lfdNr), out numberDigits_lfdNr);
					// Under the shared rule, one counter serves all articles; otherwise each
					// article has its own.
					var sfam_lfdNr = parsedSeriennummerRegel == SeriennummerRegeln.Gemeinsam ? "Seriennummer_*" : ("Seriennummer_LFD_" + artikel.Artikelnummer);
					int tan_lfdNr = SeriennummerDataFunctions.GetSeriennummernTan(conn, transaction, sfam_lfdNr, manId, 1);
					// A counter longer than the width keeps its rightmost digits, and a shorter
					// one is zero-padded. With width 4, 123 gives 0123 and 12345 gives 2345.
					string lfdNr = (tan_lfdNr.ToString().Length > numberDigits_lfdNr) ? tan_lfdNr.ToString().Substring(tan_lfdNr.ToString().Length - numberDigits_lfdNr, numberDigits_lfdNr) : tan_lfdNr.ToString();
					result2 = result2.Replace(string.Format("{{lfdNr{0}}}", numberDigits_lfdNr), lfdNr.PadLeft(numberDigits_lfdNr, '0'));
                } 
                
                if (result2.Contains("{MonLfdNr"))
                {
                    var startIndex_MonLfdNr = result2.IndexOf("{MonLfdNr") + 9;
                    var endIndex_MonLfdNr = result2.IndexOf("}", startIndex_MonLfdNr - 9);
                    int numberDigits_MonLfdNr;
                    int.TryParse(result2.Substring(startIndex_MonLfdNr, endIndex_MonLfdNr - startIndex_MonLfdNr), out numberDigits_MonLfdNr);
                    var sfam_MonLfdNr = "";
                    if (parsedSeriennummerRegel == SeriennummerRegeln.Gemeinsam)
                    {
                        // The counter key includes the period from Date2Periode, so each period
                        // has its own key. As with lfdNr, the counter is either shared or per
                        // article.
                        sfam_MonLfdNr = "Seriennummer_" + DateFunctions.Date2Periode(conn, transaction,
                        manId, grundlageDatum) + "_" + "*";

                    }
                    else
                    {
                        sfam_MonLfdNr = "Seriennummer_LFD_" + DateFunctions.Date2Periode(conn, transaction,
                        manId, grundlageDatum) + "_" + artikel.Artikelnummer;
                    }
                    int tan_MonLfdNr = SeriennummerDataFunctions.GetSeriennummernTan(conn, transaction, sfam_MonLfdNr, manId, 1);
                    string MonLfdNr = (tan_MonLfdNr.ToString().Length > numberDigits_MonLfdNr) ? tan_MonLfdNr.ToString().Substring(tan_MonLfdNr.ToString().Length - numberDigits_MonLfdNr, numberDigits_MonLfdNr) : tan_MonLfdNr.ToString();
                    result2 = result2.Replace(string.Format("{{MonLfdNr{0}}}", numberDigits_MonLfdNr), MonLfdNr.PadLeft(numberDigits_MonLfdNr, '0'));
                }

				// Each bracket pair, leftmost first, is evaluated as an NCalc expression and
				// replaced by its result, so [2*3] becomes 6. Placeholders are already filled by
				// this point, so an expression can use their values.
				while (result2.Contains("[") && result2.Contains("]"))
				{
					var substring = result2.Substring(result2.IndexOf("[") + 1, (result2.IndexOf("]") - result2.IndexOf("[") - 1));
					var searchstring = "[" + substring + "]";
					var e = new Expression(substring);
					result2 = result2.Replace(searchstring.ToString(), e.Evaluate().ToString());
				}
				// ABA-9663: [REG20200805] - Präfix und Suffix ermitteln
				//					     [SER20200805] - Präfix und Suffix ermitteln
				// Die Einstellungen aus der Artikelverwaltung werden vorerst ausser Kraft gesetzt, außer es trifft der Fall LNR Artikel zu
				if (parsedSeriennummerRegel == SeriennummerRegeln.Gemeinsam)
				{
					// Under the shared rule, prefix and suffix come from company settings, and a
					// missing setting counts as empty. The article fields are used only in the
					// other case.
					var praefixRegel = MandantPropertyManager.GetValue(conn, transaction, manId, 250209234);
					praefixRegel = praefixRegel ?? "";

					var suffixRegel = MandantPropertyManager.GetValue(conn, transaction, manId, 250209235);
					suffixRegel = suffixRegel ?? "";

					result2 = praefixRegel + result2 + suffixRegel;

				}
				else
				{
					// Präfix und Suffix ermitteln
					var praefixRegel = artikel.UserDefinedFields["USER_SeriennummerPraefix"].Value.ToString();
					praefixRegel = praefixRegel ?? "";

					var suffixRegel = artikel.UserDefinedFields["USER_SeriennummerSuffix"].Value.ToString();
					suffixRegel = suffixRegel ?? "";

					result2 = praefixRegel + result2 + suffixRegel;

				}

				// {Zaehler} alone uses width 1, while {ZaehlerN} uses N digits. The prefix and
				// suffix are already added, so the uniqueness check covers the full serial.
				if (result2.Contains("{Zaehler"))
				{
					var n = 1;
					if (!result2.Contains("{Zaehler}"))
					{
						var startIndex = result2.IndexOf("{Zaehler") + 8;
						var endIndex = result2.IndexOf("}", startIndex - 8);
						int.TryParse(result2.Substring(startIndex, endIndex - startIndex), out n);
					}
					// The format is n zeros, so with n = 3 the value 5 is written as 005.
					result2 = ReplaceZaehler(conn, transaction, manId, artikel, seriennummer, parsedSeriennummerRegel, result2, new string('0', n));
				}
				var item = seriennummer.Clone();
				item.Seriennummer = result2;
				result.Add(item);
				// The item is added to the batch list so that later iterations treat its value as
				// taken.
				_cacheSeriennummernGenerated.Add(item);
			}
			return result;
		}

		/// <summary>
		/// Replace the {Zaehler} placeholder in the chNummer-string with a counter for each seriennummer.
		/// </summary>
		private string ReplaceZaehler(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, SeriennummerRegeln seriennummerRegel, string chNummer, string zaehlerFormat)
		{
			// Removes the token and appends the lowest free counter, starting at 1. The counter
			// goes at the end of the text wherever the token stood. Example: "AB{Zaehler3}X"
			// becomes "ABX001", or "ABX002" if "ABX001" is taken.
			if (!chNummer.Contains("{Zaehler")) return chNummer;
			// The suffix is the format's width, which rebuilds the token text; "000" gives
			// {Zaehler3}.
			string zaehlerSuffix = string.IsNullOrWhiteSpace(zaehlerFormat) ? "" : zaehlerFormat.Length.ToString();
			chNummer = chNummer.Replace("{Zaehler{0}}".Replace("{0}", zaehlerSuffix), "");
			chNummer = chNummer.Replace("{Zaehler}", "");
			var i = 1;
			while (true)
			{
				var chTemp = chNummer + i.ToString(zaehlerFormat);
				// A candidate is taken only if neither the batch list (same article, variant and
				// number) nor the database knows it. Under the shared rule, both checks ignore
				// article and variant.
				var exists = _cacheSeriennummernGenerated.Exists(f => (seriennummerRegel == SeriennummerRegeln.Gemeinsam || (f.Artikelnummer == artikel.Artikelnummer && f.AuspraegungId == seriennummer.AuspraegungId)) && f.Seriennummer == chTemp);
				if (exists)
					i++;
				else
				{
					// query database
					if (seriennummerRegel == SeriennummerRegeln.Gemeinsam)
						exists = SeriennummerDataFunctions.SeriennummerExists(conn, transaction, manId, chTemp);
					else
						exists = SeriennummerDataFunctions.SeriennummerExists(conn, transaction, manId, artikel.Artikelnummer, seriennummer.AuspraegungId, chTemp);

					// The loop ends only on a value that passes both checks, and each clash raises
					// i by one.
					if (exists)
						i++;
					else
					{
						chNummer = chTemp;
						break;
					}
				}
			}
			return chNummer;
		}
	}
}
