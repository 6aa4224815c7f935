/*
 * Reads, creates and splits serial number records of the abaSeriennummern table. Lookups go by
 * mandant, article and variant, plus either the serial number or the external serial user field,
 * and they trim the returned serial number. Create only builds an in-memory item with user fields,
 * creation date, shift and the article's cost fields; it saves nothing. Split derives the next
 * free dotted suffix for an existing serial and can insert the copy. All reads use
 * readuncommitted, so they may see uncommitted rows of other transactions.
 */
using belnetor.Sage100.Integration;
using belnetor.Shared;
using belnetor.Shared.Data;

using Dapper;

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.RENROZO.Seriennummern
{
    public static class SeriennummerData
    {
        /// <summary>
        /// Liefert die Seriennummer. Wenn nicht vorhanden ist <code>null</code> zurück.
        /// </summary>
        public static SeriennummerItem Get(IDbConnection conn, short manId, string artikelnummer, int auspraegungId, string seriennummer, IDbTransaction transaction = null)
        {
            // A blank serial number returns null without querying.
            if (string.IsNullOrWhiteSpace(seriennummer))
                return null;

            string cmdText = @"select * from abaSeriennummern with (readuncommitted) where Mandant=@Mandant and Artikelnummer = @artikelnummer and AuspraegungId = @auspraegungId and Seriennummer = @seriennummer";
            SeriennummerItem item = conn.QueryWithUserFieldsFirstOrDefault<SeriennummerItem>(cmdText, new { Mandant = manId, artikelnummer, auspraegungId, seriennummer }, transaction: transaction);

            // Trimming lets callers compare the serial number without surrounding blanks.
            if (item != null && !string.IsNullOrWhiteSpace(item.Seriennummer))
                item.Seriennummer = item.Seriennummer.Trim();

            return item;
        }

        /// <summary>
        /// Liefert die Seriennummer. Wenn nicht vorhanden ist <code>null</code> zurück.
        /// </summary>
        public static SeriennummerItem GetBySeriennummerExtern(IDbConnection conn, short manId, string artikel, int auspraegungId, string seriennummerExtern, IDbTransaction transaction = null)
        {
            // Delegates with dateToday false, so no date filter is applied.
            return GetBySeriennummerExtern(conn, manId, artikel, auspraegungId, seriennummerExtern, transaction, false);
        }

        /// <summary>
        /// Liefert die Seriennummer. Wenn nicht vorhanden ist <code>null</code> zurück.
        /// </summary>
        public static SeriennummerItem GetBySeriennummerExtern(IDbConnection conn, short manId, string artikelnummer, int auspraegungId, string seriennummerExtern, IDbTransaction transaction = null, bool dateToday = false)
        {
            if (string.IsNullOrWhiteSpace(seriennummerExtern))
                return null;

            string cmdText = @"select * from abaSeriennummern with (readuncommitted) where Mandant=@Mandant and Artikelnummer = @artikelnummer and AuspraegungId = @AuspraegungId and USER_SerienNrExtern=@seriennummerExtern";
            // Style 104 converts both sides to dd.mm.yyyy text and back, which compares the
            // creation date with today by day only. A missing creation date is replaced by
            // yesterday, so such rows never match.
            if (dateToday)
                cmdText += @" and convert(datetime, convert(varchar(20), isnull(USER_ErstelltDatum, Dateadd(Day, -1, GetDate())), 104), 104) = convert(datetime, convert(varchar(20), GetDate(), 104), 104)";

            SeriennummerItem item = conn.QueryWithUserFieldsFirstOrDefault<SeriennummerItem>(cmdText, new { Mandant = manId, artikelnummer, auspraegungId, seriennummerExtern }, transaction: transaction);

            if (item != null && !string.IsNullOrWhiteSpace(item.Seriennummer))
                item.Seriennummer = item.Seriennummer.Trim();

            return item;
        }


        /// <summary>
        /// Throws for a blank article number or for mandant 0. The returned item is not written to
        /// the database.
        /// </summary>
        public static SeriennummerItem Create(IDbConnection conn, IDbTransaction transaction, short manId, string artikelnummer, int auspraegungId, string seriennummer, DateTime? verfallsdatum, string charge, DateTime? erstelltDatum = null, int? faBelId = null)
        {
            if (string.IsNullOrWhiteSpace(artikelnummer))
                throw new ArgumentNullException("Artikel required");

            if (manId == 0)
                throw new ArgumentNullException("manId required");

            SeriennummerItem item = new SeriennummerItem()
            {
                Mandant = manId,
                Seriennummer = seriennummer,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                Verfallsdatum = verfallsdatum,
                Charge = charge,
                Langtext = ".",
            };
            // User fields are attached here so that later readers, such as the MHD generators
            // reading FaBelID, can access them.
            item.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, transaction, item.UserDefinedFieldsClassName);
            // falls das Grundlagedatum nicht direkt über die Signatur übergeben wird wird dieses über die Seriennummernparameter bestimmt
            item.ErstelltDatum = erstelltDatum.GetValueOrDefault().IsSageValidDateTime() ? erstelltDatum : SeriennummerDataFunctions.GrundlageDatum(conn, transaction, manId, faBelId);

            // Schichtermittlung
            ProduktionSchichtItem schicht = ProduktionSchichtData.Get(conn, transaction, manId, item.ErstelltDatum.GetValueOrDefault());
            // If no shift is found for the creation date, both shift fields stay null.
            item.SchichtID = schicht?.SchichtID;
            item.Schichtnummer = schicht?.Schichtnummer;

            // Kostentraeger & Kostenstelle einsetzen
            ArtikelItem artikel = ArtikelData.Get(conn, transaction, manId, artikelnummer, true);
            item.Kostenstelle = artikel.Kostenstelle;
            item.Kostentraeger = artikel.Kostentraeger;

            return item;
        }

        /// <summary>
        /// Returns the given item unchanged when its serial number does not exist yet. Otherwise a
        /// numeric last dot segment is taken as the counter and cut off, and the counter is raised
        /// until the result is free. For example, "A" becomes "A.1", "A.1" becomes "A.2" or higher
        /// if that is taken, and "A.x" keeps its full text as the base and becomes "A.x.1".
        /// </summary>
        public static SeriennummerItem Split(IDbConnection conn, IDbTransaction trans, short manId, SeriennummerItem seriennummerItem, Boolean saveSeriennummer = true)
        {
            if (!SeriennummerDataFunctions.SeriennummerExists(conn, trans, manId, seriennummerItem.Artikelnummer, seriennummerItem.AuspraegungId, seriennummerItem.Seriennummer))
                return seriennummerItem;

            int newLfd = 0;
            string seriennummerBasis = seriennummerItem.Seriennummer;
            if (seriennummerItem.Seriennummer.Contains("."))
            {
                string[] tokens = seriennummerItem.Seriennummer.Split('.');
                // A failed TryParse sets newLfd to 0, so the base keeps the whole serial number.
                if (int.TryParse(tokens[tokens.Length - 1], out newLfd))
                {
                    // The length of the segment text is used, so a suffix with leading zeros such
                    // as "A.03" is cut whole and yields "A.4".
                    seriennummerBasis = seriennummerBasis.Substring(0, seriennummerBasis.Length - tokens[tokens.Length - 1].Length - 1);
                }
            }

            newLfd++;
            string newSeriennummer = $"{seriennummerBasis}.{newLfd}";
            // Each candidate is checked within the same transaction until an unused one is found.
            while (SeriennummerDataFunctions.SeriennummerExists(conn, trans, manId, seriennummerItem.Artikelnummer, seriennummerItem.AuspraegungId, newSeriennummer))
            {
                newLfd++;
                newSeriennummer = $"{seriennummerBasis}.{newLfd}";
            }

            SeriennummerItem result = seriennummerItem.Clone();
            result.Seriennummer = newSeriennummer;

            // Without saveSeriennummer, the new number is only returned and not inserted.
            if (saveSeriennummer)
                belnetor.Shared.Data.SeriennummerData.Insert(conn, trans, new List<SeriennummerItem>() { result });

            return result;
        }

        public static short? GetIstFreigegeben(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string seriennummer)
        {
            string cmdText = @"select USER_IstFreigegeben from abaSeriennummern with (readuncommitted) where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Seriennummer = @seriennummer";
            // Returns null when no matching row exists.
            return conn.QueryFirstOrDefault<short?>(cmdText, new { manId, artikelnummer, auspraegungId, seriennummer }, trans);
        }

        public static FreigabeStatus GetFreigabeStatus(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string seriennummer)
        {
            string cmdText = @"select abaFreigabeStatus from abaSeriennummern with (readuncommitted) where Mandant = @manId and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Seriennummer = @seriennummer";
            // With no matching row, QueryFirstOrDefault<short> returns 0, which is cast to the
            // FreigabeStatus with value 0.
            return (FreigabeStatus)conn.QueryFirstOrDefault<short>(cmdText, new { manId, artikelnummer, auspraegungId, seriennummer }, trans);
        }

    }
}
