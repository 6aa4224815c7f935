/*
 * Produces sequential serial numbers for an article. Each number is drawn from a counter keyed by
 * the article number and wrapped in the article's prefix and suffix. Candidates already in the
 * caller's batch list or in the database are skipped. Each accepted serial is a clone of the
 * template item with only the serial replaced.
 */
using belnetor.Shared.Data;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Default serialnumber-generator with a unique tan per article.
    /// </summary>
	public class SeriennummerGenFortlaufend : ISeriennummerGenerator
	{
        /// <summary>
        /// Generates fortlaufende seriennummers.
        /// </summary>
        public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern)
        {
            // Passes an empty batch list, so only database duplicates are skipped.
            return Generate(conn, transaction, manId, artikel, seriennummer, anzahlSeriennummern, new List<belnetor.Shared.Data.SeriennummerItem>());
        }

        /// <summary>
        /// Generates fortlaufende seriennummers.
        /// </summary>
        public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern, List<belnetor.Shared.Data.SeriennummerItem> cacheSeriennummernGenerated)
		{
            // A count of 0 is treated as a request for one serial.
            if(anzahlSeriennummern == 0) anzahlSeriennummern = 1;
            if (cacheSeriennummernGenerated == null) cacheSeriennummernGenerated = new List<belnetor.Shared.Data.SeriennummerItem>();

            
            string sfam = "Seriennummer_" + artikel.Artikelnummer;
			string sn = null;
			var results = new List<SeriennummerItem>();
			int i = 0;

            // Addiere zur Seriennummer den Präfix und den Suffix
            // Präfix und Suffix ermitteln
            var praefix = artikel.UserDefinedFields["USER_SeriennummerPraefix"].GetString();
            var suffix = artikel.UserDefinedFields["USER_SeriennummerSuffix"].GetString();

            do
			{
				sn = SeriennummerDataFunctions.GetSeriennummernTan(conn, transaction, sfam, manId, 1).ToString();
                sn = praefix + sn + suffix;
                // Inside a do-while, continue jumps to the loop test. Because i is unchanged,
                // another number is drawn, and each skipped candidate uses up one counter value.
                // Example: prefix "A", counter 41 gives "A41"; if that exists, the next try is
                // "A42". This method only reads the batch list and never adds to it.
                if (cacheSeriennummernGenerated.Any(f => f.Artikelnummer == artikel.Artikelnummer && f.AuspraegungId == seriennummer.AuspraegungId && f.Seriennummer == sn)) continue;
                if (SeriennummerDataFunctions.SeriennummerExists(conn, transaction, manId, artikel.Artikelnummer, seriennummer.AuspraegungId, sn)) continue;
				var item = seriennummer.Clone();
				item.Seriennummer = sn;
				results.Add(item);
				i++;
			} while (i < anzahlSeriennummern);
			return results;
		}
	}
}
