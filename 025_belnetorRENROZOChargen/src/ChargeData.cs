/*
 * Looks up single ELBELORChargen rows by batch number or by the external batch field. It builds
 * new, unsaved batch items with date, shift and cost data filled in, derives the next free
 * numbered split of an existing batch, and reads the two release fields. All reads use
 * readuncommitted, so they can see rows other transactions have not committed yet, and each passes
 * the optional transaction through to Dapper. Batch numbers handed back by the lookups are
 * trimmed. Create takes its fallback date from ChargeDataFunctions, and Split uses it for its
 * existence checks.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Reads, builds and splits rows of ELBELORChargen; every lookup is keyed by Mandant, Artikel,
    /// AuspraegungId and Charge.
    /// </summary>
    public static class ChargeData
    {
        /// <summary>
        /// Returns null at once for a blank batch number, without querying; otherwise returns the
        /// first matching row, or null when none matches.
        /// </summary>
        public static ChargeItem Get(IDbConnection conn, Int16 manId, string artikel, Int32 auspraegungId, string charge, IDbTransaction transaction = null)
        {
            if (string.IsNullOrWhiteSpace(charge))
                return null;

            string sql = "select * from ELBELORChargen with (readuncommitted) where Mandant=@Mandant and Artikel=@Artikel and AuspraegungId=@AuspraegungId and Charge=@Charge";
            var p = new { Mandant = manId, Artikel = artikel, AuspraegungId = auspraegungId, Charge = charge };
            var item = conn.QueryWithUserFieldsFirstOrDefault<ChargeItem>(sql, p, transaction);
            // Trims the stored number so callers get it without surrounding blanks; a null or
            // blank stored value is left as it is.
            if (item != null && !string.IsNullOrWhiteSpace(item.Charge))
                item.Charge = item.Charge.Trim();

            return item;
        }

        public static ChargeItem GetByChargeExtern(IDbConnection conn, Int16 manId, string artikel, Int32 auspraegungId, string chargeExtern, IDbTransaction transaction = null)
        {
            return GetByChargeExtern(conn, manId, artikel, auspraegungId, chargeExtern, transaction, false);
        }

        /// <summary>
        /// With dateToday the row must also have been created today. Both sides are converted to
        /// text in style 104 (dd.mm.yyyy) and back, which drops the time of day, and a null
        /// USER_ErstelltDatum is replaced by yesterday so such rows never match.
        /// </summary>
        public static ChargeItem GetByChargeExtern(IDbConnection conn, Int16 manId, string artikel, Int32 auspraegungId, string chargeExtern, IDbTransaction transaction = null, bool dateToday = false)
        {
            if (string.IsNullOrWhiteSpace(chargeExtern))
                return null;

            string sql = "select * from ELBELORChargen with (readuncommitted) where Mandant=@Mandant and Artikel=@Artikel and AuspraegungId=@AuspraegungId and USER_ChargeExtern=@ChargeExtern";
            if (dateToday)
                sql += " and convert(datetime, convert(varchar(20), isnull(USER_ErstelltDatum, Dateadd(Day, -1, GetDate())), 104), 104) = convert(datetime, convert(varchar(20), GetDate(), 104), 104)";

            var p = new { Mandant = manId, Artikel = artikel, AuspraegungId = auspraegungId, ChargeExtern = chargeExtern };
            var item = conn.QueryWithUserFieldsFirstOrDefault<ChargeItem>(sql, p, transaction);
            if (item != null && !string.IsNullOrWhiteSpace(item.Charge))
                item.Charge = item.Charge.Trim();

            return item;
        }

        /// <summary>
        /// Builds a batch item in memory only; nothing is written here. Throws when the article is
        /// blank or the Mandant is 0. The creation date is the given one if it passes
        /// IsSageValidDateTime, else the date from GrundlageDatum for the optional production
        /// order; shift and cost fields then follow from that date and from the article.
        /// </summary>
        public static ChargeItem Create(IDbConnection conn, IDbTransaction transaction, Int16 manId, string artikel, Int32 auspraegungId, string charge, DateTime? verfallsdatum, DateTime? erstelltDatum = null, int? faBelId = null)
        {
            if (string.IsNullOrWhiteSpace(artikel))
                throw new ArgumentNullException("Artikel required");

            if (manId == 0)
                throw new ArgumentNullException("manId required");

            var item = new ChargeItem
            {
                Mandant = manId,
                Charge = charge,
                Artikel = artikel,
                AuspraegungId = auspraegungId,
                Verfallsdatum = verfallsdatum,
                Langtext = "."
            };

            item.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(conn, transaction, item.UserDefinedFieldsClassName);
            item.ErstelltDatum = erstelltDatum.GetValueOrDefault().IsSageValidDateTime() ? erstelltDatum : ChargeDataFunctions.GrundlageDatum(conn, transaction, manId, faBelId);

            var schicht = ProduktionSchichtData.Get(conn, transaction, manId, item.ErstelltDatum.GetValueOrDefault());
            // When no shift is found for the date, both shift fields stay null.
            item.SchichtID = schicht?.SchichtID;
            item.Schichtnummer = schicht?.Schichtnummer;

            var artItem = ArtikelData.Get(conn, transaction, manId, artikel, true);
            item.Kostenstelle = artItem.Kostenstelle;
            item.Kostentraeger = artItem.Kostentraeger;

            return item;
        }

        /// <summary>
        /// Returns the given item unchanged and writes nothing when its number does not exist yet.
        /// Otherwise the copy is numbered one above a trailing numeric part: "A.02" gives base "A"
        /// and split 2, so "A.3" is tried, then "A.4" while that is taken. "A" and "A.B" have no
        /// numeric tail, so split stays 0 and they give "A.1" and "A.B.1".
        /// </summary>
        public static ChargeItem Split(IDbConnection conn, IDbTransaction trans, Int16 manId, ChargeItem chargeItem, bool saveCharge = true)
        {
            // Nummer des Splits bestimmen
            if (!ChargeDataFunctions.ChargeExists(conn, trans, manId, chargeItem.Artikel, chargeItem.AuspraegungId, chargeItem.Charge))
                return chargeItem;

            int split = 0;
            string chargenummer = chargeItem.Charge;
            if (chargeItem.Charge.Contains("."))
            {
                var splitted = chargeItem.Charge.Split('.');
                if (int.TryParse(splitted[splitted.Length - 1], out split))
                {
                    // Cuts the text after the last dot plus the dot itself, so "A.02" becomes
                    // base "A".
                    chargenummer = chargenummer.Substring(0, chargenummer.Length - splitted[splitted.Length - 1].Length - 1);
                }

            }

            split++;
            var cNeu = string.Format("{0}.{1}", chargenummer, split);
            while (ChargeDataFunctions.ChargeExists(conn, trans, manId, chargeItem.Artikel, chargeItem.AuspraegungId, cNeu))
            {
                split++;
                cNeu = string.Format("{0}.{1}", chargenummer, split);
            }

            // The new number goes on a clone, so the caller's item keeps its original number; the
            // copy is inserted only when saveCharge is true.
            var chargeItemNeu = chargeItem.Clone();
            chargeItemNeu.Charge = cNeu;

            if (saveCharge)
                belnetor.Shared.Data.ChargeData.Insert(conn, trans, new List<ChargeItem>() { chargeItemNeu });

            return chargeItemNeu;
        }

        public static Int16? GetIstFreigegeben(IDbConnection conn, IDbTransaction trans, Int16 manId, string artikel, Int32 auspraegungId, string charge)
        {
            var p = new { manId, auspraegungId, artikel, charge };
            var sql = "select USER_IstFreigegeben from ELBELORChargen with (readuncommitted) where Mandant = @manId and Artikel = @artikel and AuspraegungID = @auspraegungId and Charge = @charge";
            // Null when no row matches or the column is null.
            return conn.QueryFirstOrDefault<Int16?>(sql, p, trans);
        }

        public static FreigabeStatus GetFreigabeStatus(IDbConnection conn, IDbTransaction trans, Int16 manId, string artikel, Int32 auspraegungId, string charge)
        {
            var p = new { manId, auspraegungId, artikel, charge };
            var sql = "select abaFreigabeStatus from ELBELORChargen with (readuncommitted) where Mandant = @manId and Artikel = @artikel and AuspraegungID = @auspraegungId and Charge = @charge";
            // QueryFirstOrDefault<Int16> gives 0 when no row matches, so a missing batch is cast
            // from 0 to FreigabeStatus.
            return (FreigabeStatus)conn.QueryFirstOrDefault<Int16>(sql, p, trans);
        }
    }
}
