/*
 * Resolves the batch number for a booking. An existing batch is reused, and a given number on a
 * batch-required article is kept. Otherwise a best-before date is filled in if needed, and a
 * generator chosen from the article's numbering rule creates the number. The generator is picked
 * on each call from the article field USER_ChargennummerRegel and, for some rules, from Mandant
 * settings or the USER_ChargenSonderregel text. A list of batches already generated in the same
 * run is passed into generators, so one that checks it avoids numbers not yet in the database.
 * After generation the number is trimmed and the release status initialised.
 */
using belnetor.RENROZO.Chargen.Properties;
using belnetor.Shared;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;

namespace belnetor.RENROZO.Chargen
{
    public static class ChargeGeneratorsFactory
    {
        /// <summary>
        /// Returns the stored batch, trimmed, when the number exists. When the number is not stored
        /// but is given and the article has Chargenpflicht 1, returns the caller's item trimmed.
        /// Otherwise it fills in the caller's own item and returns it.
        /// </summary>
        public static ChargeItem GenerateCharge(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, ChargeItem charge, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            // "<automatisch>" als Chargennummer entfernen, dann die vorhandene oder neu erzeugte Charge ermitteln bzw. erzeugen
            if (charge != null && !string.IsNullOrWhiteSpace(charge.Charge) && charge.Charge.ToLower().Contains("<automatisch".ToLower()))
                charge.Charge = null;

            // A blank number makes ChargeData.Get return null without querying, so cleared
            // placeholders always reach the generation path.
            var chargeItem = ChargeData.Get(conn, artikel.Mandant, artikel.Artikelnummer, charge.AuspraegungId, charge.Charge, trans);
            if (chargeItem == null)
            {
                if (!string.IsNullOrWhiteSpace(charge.Charge) && artikel.Chargenpflicht.GetValueOrDefault() == 1)
                {
                    // Charge ist kein Wareneingang, also lass die tatsächlich Chargennummer einfach mal bestehen und erzeuge kein Mhd
                    charge.Charge = charge.Charge.Trim();
                    return charge;
                }
                else
                {
                    // From here on, chargeItem and charge are the same object, so the changes
                    // below land on the caller's item.
                    chargeItem = charge;
                }
            }
            else
            {
                if (!string.IsNullOrWhiteSpace(chargeItem.Charge))
                    chargeItem.Charge = chargeItem.Charge.Trim();

                return chargeItem;
            }

            // Only a missing or invalid best-before date is generated; a valid given one is kept.
            if (!charge.Verfallsdatum.GetValueOrDefault().IsSageValidDateTime())
                chargeItem.Verfallsdatum = MhdGeneratorsFactory.GenerateMhd(conn, trans, artikel, chargeItem);

            if (string.IsNullOrWhiteSpace(chargeItem.Charge))
            {
                // Chargennummer generieren
                IChargenummerGenerator generator = GetGenerator(conn, trans, artikel);
                // A null generator comes from rule None without the Mandant flag, or from an
                // unknown rule value.
                if (generator == null)
                    throw new ApplicationException(string.Format(Resources.ErrorNoChargeGeneratorDefined, artikel.Artikelnummer));

                chargeItem = generator.Generate(conn, trans, artikel.Mandant, artikel, chargeItem, cacheChargenGenerated);
            }

            // Generators may return null, which ends here with an exception.
            if (chargeItem == null)
                throw new Exception("Charge für Artikel " + artikel.Artikelnummer + " konnte nicht erzeugt werden.");

            chargeItem.Charge = chargeItem.Charge.Trim();
            // Release status is set only on this path; numbers returned earlier, whether existing
            // or kept, skip it.
            FreigabeFunctions.InitFreigabeStatus(conn, trans, artikel.Mandant, artikel, chargeItem);
            return chargeItem;
        }

        /// <summary>
        /// Uses a fresh, empty cache, so only the database checks keep numbers unique.
        /// </summary>
        public static ChargeItem GenerateCharge(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, ChargeItem charge)
        {
            return GenerateCharge(conn, trans, artikel, charge, new List<belnetor.Shared.Data.ChargeItem>());
        }

        /// <summary>
        /// Create is called with no number and no best-before date, so the lookup in GenerateCharge
        /// finds nothing and a generator assigns the number. Generation then works with the
        /// creation date, shift and cost data that Create filled in.
        /// </summary>
        public static ChargeItem GenerateCharge(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, int auspraegungId)
        {
            var chargeItem = ChargeData.Create(conn, trans, artikel.Mandant, artikel.Artikelnummer, auspraegungId, null, null, null);
            return GenerateCharge(conn, trans, artikel, chargeItem);
        }

        /// <summary>
        /// Rule None gives the shared running counter only when a Mandant boolean setting is on,
        /// and null otherwise. Rule Gemeinsam gives the running counter when a Mandant int setting
        /// equals 2, and the placeholder generator otherwise. Nummerisch,
        /// MaterialChargeToFertigCharge and Sonderregel map as below, and any other value gives
        /// null.
        /// </summary>
        private static IChargenummerGenerator GetGenerator(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel)
        {
            // A null field value becomes 0 through GetValueOrDefault before the cast.
            ChargennummerRegeln chargennummerRegel = (ChargennummerRegeln)artikel.UserDefinedFields["USER_ChargennummerRegel"].GetValue<Int32>().GetValueOrDefault();

            if (chargennummerRegel == ChargennummerRegeln.None)
            {
                bool gemeinsam = MandantPropertyManager.GetBoolValue(conn, trans, artikel.Mandant, 250203899, false);
                if (gemeinsam)
                    return new ChargeGenGemeinsamFortlaufend();

                return null;
            }
            else if (chargennummerRegel == ChargennummerRegeln.Gemeinsam)
            {
                var arNrSuche = MandantPropertyManager.GetIntValue(conn, trans, artikel.Mandant, 250203833, 0);
                if (arNrSuche == 2)
                {
                    // Wenn mit dem RVB Band-Portal gearbeitet wird, muss fortlaufend gearbeitet werden,
                    // da ansonsten die Chargennummern doppelt vergebenen wird. In diesem Fall kann es 
                    // leider zu großen Zahlen kommen. 
                    return new ChargeGenGemeinsamFortlaufend();
                }
                else
                {
                    return new ChargeGenPlatzHalter();
                }

            }
            else if (chargennummerRegel == ChargennummerRegeln.Nummerisch)
            {
                return new ChargeGenFortlaufend();
            }
            else if (chargennummerRegel == ChargennummerRegeln.MaterialChargeToFertigCharge)
            {
                return new ChargeGenMaChargeToFertigmeldung();
            }
            else if (chargennummerRegel == ChargennummerRegeln.Sonderregel)
            {
                string chargenSonderregel = artikel.UserDefinedFields["USER_ChargenSonderregel"].GetString();
                if (chargenSonderregel == null || string.IsNullOrWhiteSpace(chargenSonderregel))
                    throw new ApplicationException(string.Format(Resources.ErrorNoChargeSonderregelDefined, artikel.Artikelnummer));

                // The rule text is matched in upper case against fixed labels, so letter case in
                // the stored text does not matter. An unrecognised text falls back to the
                // placeholder generator, while a blank one throws above.
                switch (chargenSonderregel.ToUpper())
                {
                    case "CHARGENNUMMER (LINIE, JAHR, LFD. TAG, UHRZEIT)":
                        return new ChargeGenLJTU();
                    case "CHARGENNUMMER (L + JUL. TAG + JAHR + AP)":
                        return new ChargeGenLTA();
                    case "CHARGENNUMMER (LJ + JUL. TAG + JAHR + AP)":
                        return new ChargeGenLJTA();
                    case "CHARGENNUMMER (LS + JUL. TAG + JAHR + AP)":
                        return new ChargeGenLSTA();
                    case "CHARGENNUMMER (MHD)":
                        return new ChargeGenMHD();
                    default:
                        return new ChargeGenPlatzHalter();
                }
            }
            else
                return null;
        }
    }

    /// <summary>
    /// Builds numbers from one counter shared by every article, since its key "Charge_*" has no
    /// article part. Each number is wrapped in the article's prefix and suffix fields and two
    /// Mandant text settings.
    /// </summary>
    public class ChargeGenGemeinsamFortlaufend : IChargenummerGenerator
    {
        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, Int16 manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            return Generate(conn, transaction, manId, artikelItem, chargeItem, new List<belnetor.Shared.Data.ChargeItem>());
        }

        /// <summary>
        /// The cache is only read here; adding the result to it is left to the caller.
        /// </summary>
        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, Int16 manId, ArtikelItem artikelItem, ChargeItem chargeItem, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            if (cacheChargenGenerated == null)
                cacheChargenGenerated = new List<belnetor.Shared.Data.ChargeItem>();

            string charge;
            string key = ChargeDataFunctions.TanPraefixCharge + ChargeDataFunctions.TanSuffixCharge;

            var userDefinedFieldPraefix = artikelItem.UserDefinedFields["USER_ChargennummerPraefix"].GetString();
            var userDefinedFieldSuffix = artikelItem.UserDefinedFields["USER_ChargennummerSuffix"].GetString();
            var teil1 = MandantPropertyManager.GetValue(conn, transaction, manId, 250203834, (string)null);
            var teil2 = MandantPropertyManager.GetValue(conn, transaction, manId, 250203835, (string)null);

            do
            {
                charge = ChargeDataFunctions.GetChargenTan(conn, transaction, key, manId, 1).ToString();
                // Parts are joined as article prefix, first setting, counter, second setting,
                // article suffix, and null parts add nothing. For example, prefix "P", counter
                // 100000 and suffix "X" with both settings null give "P100000X".
                charge = userDefinedFieldPraefix + teil1 + charge + teil2 + userDefinedFieldSuffix;
                if (ChargeDataFunctions.ChargeExists(conn, transaction, manId, artikelItem.Artikelnummer, chargeItem.AuspraegungId,
                    charge) || cacheChargenGenerated.Any(c => c.Artikel == artikelItem.Artikelnummer && c.AuspraegungId == chargeItem.AuspraegungId && c.Charge == charge))
                {
                    // Die Nummer ist bereits vergeben, daher eine neue ermitteln und erneut prüfen ob die Nummer im System schon verwendet wird
                    charge = null;
                    // continue jumps to the while test, which is true because charge was set to
                    // null, so a new counter value is drawn; each retry uses up a counter value.
                    continue;
                }
            }
            while (charge == null);

            chargeItem.Charge = charge;
            return chargeItem;
        }
    }

    // Chargengenerator, der bei "Fertigmeldungen" die Chargennummer der letzten Materialbuchung, die mit dem Fertigartikel
    // in der Stückliste aufgelistet ist, in die Fertigmeldung übernimmt
    public class ChargeGenMaChargeToFertigmeldung : IChargenummerGenerator
    {
        #region IChargenummerGenerator Members

        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, Int16 manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            return Generate(conn, transaction, manId, artikelItem, chargeItem, new List<belnetor.Shared.Data.ChargeItem>());
        }

        /// <summary>
        /// Looks at feedbacks of type 2 on the item's production order whose order position has
        /// USER_UebernahmeChargeInFertigartikel set to -1, and takes the batch of the newest one by
        /// RueckmeldungId. A null FaBelId is queried as 0. Throws when no such feedback is found.
        /// </summary>
        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, Int16 manId, ArtikelItem artikelItem, ChargeItem chargeItem, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            string sql = "select top 1 c.* from ELBELORPpsRueckmeldungen r with (readuncommitted)";
            sql += " inner join ELBELORPpsRueckmeldungenChargen rc with (readuncommitted) on r.Mandant = rc.Mandant and r.RueckmeldungID = rc.RueckmeldungID";
            sql += " inner join ELBELORChargen c with (readuncommitted) on r.Mandant = c.Mandant and r.Artikelnummer = c.Artikel and r.AuspraegungID = c.AuspraegungID and rc.Charge = c.Charge ";
            sql += " inner join ELBELORPpsFaBelegePositionen fbp with (readuncommitted) on r.Mandant = fbp.Mandant and r.Artikelnummer = fbp.RessourceNummer and r.AuspraegungID = fbp.AuspraegungID and fbp.BelID = r.BelID ";
            sql += " where r.mandant = @mandant and r.BelId = @belid and r.Typ = 2 and ISNULL(fbp.USER_UebernahmeChargeInFertigartikel, 0) = -1";
            sql += " order by r.RueckmeldungId desc";

            var p = new { mandant = manId, belid = chargeItem.FaBelId.GetValueOrDefault() };
            ChargeItem ri = conn.QueryWithUserFieldsFirstOrDefault<ChargeItem>(sql, p, transaction);

            if (ri == null)
                throw new Exception(string.Format("Keine Rückmeldungen im FA {0} vorhanden für die Übernahme der Charge in das Fertigprodukt '{1}'.", chargeItem.FaBelId.GetValueOrDefault(), artikelItem.Artikelnummer));

            // Only the number and the two external fields are copied; all other fields of the
            // caller's item stay as they were.
            chargeItem.Charge = ri.Charge;
            chargeItem.ChargeExtern = ri.ChargeExtern;
            chargeItem.ChargeExternBemerkung = ri.ChargeExternBemerkung;

            return chargeItem;
        }
        #endregion
    }

    /// <summary>
    /// Uses the best-before date itself as the batch number, generating that date first when it is
    /// missing or invalid.
    /// </summary>
    public class ChargeGenMHD : IChargenummerGenerator
    {
        #region IChargenummerGenerator Members

        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, Int16 manId, ArtikelItem artikelItem, ChargeItem chargeItem)
        {
            return Generate(conn, transaction, manId, artikelItem, chargeItem, new List<belnetor.Shared.Data.ChargeItem>());
        }

        public ChargeItem Generate(IDbConnection conn, IDbTransaction transaction, Int16 manId, ArtikelItem artikelItem, ChargeItem chargeItem, List<belnetor.Shared.Data.ChargeItem> cacheChargenGenerated)
        {
            if (!chargeItem.Verfallsdatum.GetValueOrDefault().IsSageValidDateTime())
                chargeItem.Verfallsdatum = MhdGeneratorsFactory.GenerateMhd(conn, transaction, artikelItem, chargeItem);

            // DateTime.ToString uses the current culture's general date and time format, so the
            // text depends on the thread culture; a null date gives an empty string.
            chargeItem.Charge = chargeItem.Verfallsdatum.ToString();
            return chargeItem;
        }
        #endregion
    }
}
