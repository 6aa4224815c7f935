/*
 * Produces serial-number items for an article inside the caller's connection and transaction.
 * SeriennummerGeneratorsFactory.GenerateSeriennummern first reuses an existing record or a number
 * the caller supplied. Only when no number is set does it ask GetGenerator for an
 * ISeriennummerGenerator, chosen by the article's USER_SeriennummerRegel field and by Mandant
 * properties. One generator derives numbers from the expiry date, another draws them from a
 * database counter wrapped in prefixes and suffixes, and a third copies serial numbers of consumed
 * material from a production order. The cacheSeriennummernGenerated list passed down lets
 * generators skip numbers already handed out in the same run before they query the database.
 */
using belnetor.Shared;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.RENROZO.Seriennummern.Properties;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Builds numbers from the item's expiry date and appends ".1", ".2" and so on while a
    /// candidate is already taken.
    /// </summary>
    public class SeriennummerGenMhd : ISeriennummerGenerator
    {
        public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern)
        {
            return this.Generate(conn, transaction, manId, artikel, seriennummer, anzahlSeriennummern,
                new List<belnetor.Shared.Data.SeriennummerItem>());
        }
        
        public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, 
            int anzahlSeriennummern, List<belnetor.Shared.Data.SeriennummerItem> cacheSeriennummernGenerated)
        {
            // A count of zero is treated as one, so the loop below collects at least one number.
            if(anzahlSeriennummern == 0) anzahlSeriennummern = 1;
            if(cacheSeriennummernGenerated == null) cacheSeriennummernGenerated = new List<belnetor.Shared.Data.SeriennummerItem>();
            var newList = new List<SeriennummerItem>();
            int counter = 0;
            
            int fortlaufendeNr = 0;
            // An expiry date rejected by IsSageValidDateTime, including a null one read as
            // DateTime's default, is replaced via MhdGeneratorsFactory.GenerateMhd and written
            // back onto the caller's item.
            if (! seriennummer.Verfallsdatum.GetValueOrDefault().IsSageValidDateTime())
                seriennummer.Verfallsdatum = MhdGeneratorsFactory.GenerateMhd(conn, transaction, artikel, seriennummer);
            // The base string comes from the nullable date's ToString, so its format follows the
            // current culture; only the suffix changes between attempts.
            string sn = seriennummer.Verfallsdatum.ToString();
            // The loop has no other exit: it runs until anzahlSeriennummern free candidates have
            // been collected.
            do
            {
                try
                {
                    //SN MHD.1 falls SN schon existiert MHD.2, MHD.3 usw
                    var sNr = (fortlaufendeNr == 0 ? sn : $"{sn}.{fortlaufendeNr}");
                    // A candidate already in the in-run cache for the same article and Auspraegung
                    // is skipped without a database query; this method only reads the list and
                    // does not add what it returns.
                    if(cacheSeriennummernGenerated.Any(f=>f.Artikelnummer == artikel.Artikelnummer && 
                            f.AuspraegungId == seriennummer.AuspraegungId && f.Seriennummer == sNr))
                    {
                        // continue jumps to the while test, but the finally block still runs, so
                        // fortlaufendeNr advances and the next pass tries a new suffix instead of
                        // repeating this one.
                        continue;
                    }
                    else if (SeriennummerDataFunctions.SeriennummerExists(conn, transaction, manId, artikel.Artikelnummer,
                        seriennummer.AuspraegungId, sNr))
                    {
                        continue;
                    }

                    // Clone copies the user-defined fields too, so each result carries the input's
                    // values, expiry date included, and differs only in Seriennummer.
                    var seNr = seriennummer.Clone();
                    seNr.Seriennummer = sNr;
                    newList.Add(seNr);
                    counter++;
                }
                finally
                {
                    fortlaufendeNr++;
                    
                }
            } while (counter < anzahlSeriennummern);

            return newList;
        }
    }
    /// <summary>
    /// Entry point that decides between reusing a stored record, keeping a supplied number and
    /// running a generator.
    /// </summary>
    public static class SeriennummerGeneratorsFactory
    {
        //Erzeugt eine oder mehrere neue Seriennummern in abaSeriennummern
        public static IEnumerable<SeriennummerItem> GenerateSeriennummern(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, 
            SeriennummerItem seriennummer, int anzahlSeriennummern, List<belnetor.Shared.Data.SeriennummerItem> cacheSeriennummernGenerated)
        {
            // Any text containing "<automatisch", compared case-insensitively, counts as a
            // placeholder and is cleared so that a number gets generated.
            if (seriennummer != null && !string.IsNullOrWhiteSpace(seriennummer.Seriennummer) && seriennummer.Seriennummer.ToLower().Contains("<automatisch".ToLower()))
                seriennummer.Seriennummer = null;

            List<SeriennummerItem> seriennummerList = new List<SeriennummerItem>();
            // Looks up a stored record by Mandant, article, Auspraegung and the possibly cleared
            // number.
            SeriennummerItem sn = SeriennummerData.Get(conn, artikel.Mandant, artikel.Artikelnummer, seriennummer.AuspraegungId, seriennummer.Seriennummer, trans);

            if (sn == null)
            {
                // With no stored record, a supplied number on an article whose Nachweispflicht is
                // 1 is returned trimmed as given, without expiry-date filling or
                // InitFreigabeStatus.
                if (!string.IsNullOrWhiteSpace(seriennummer.Seriennummer) && artikel.Nachweispflicht.GetValueOrDefault() == 1) //check if seriennummer was set
                {
                    seriennummer.Seriennummer = seriennummer.Seriennummer.Trim();
                    seriennummerList.Add(seriennummer);
                    return seriennummerList;
                }

                // From here sn is the caller's own item, so the expiry date set below is written
                // onto it.
                sn = seriennummer;
            }
            else
            {
                // A stored record is returned alone and trimmed, whatever anzahlSeriennummern
                // says, and without InitFreigabeStatus.
                if(! string.IsNullOrWhiteSpace(sn.Seriennummer)) sn.Seriennummer = sn.Seriennummer.Trim();
                seriennummerList.Add(sn);
                return seriennummerList;
            }

            if (anzahlSeriennummern == 0) anzahlSeriennummern = 1;
            // The expiry date is filled before generating because the generators clone sn and so
            // copy it into every result.
            if (! sn.Verfallsdatum.GetValueOrDefault().IsSageValidDateTime())
                sn.Verfallsdatum = MhdGeneratorsFactory.GenerateMhd(conn, trans, artikel, sn);
            if (string.IsNullOrWhiteSpace(sn.Seriennummer))
            {
                //Seriennummer generieren
                var generator = GetGenerator(conn, trans, artikel);
                // A null generator means no rule matched for this article; this is reported with
                // the article number.
                if (generator == null)
                    throw new ApplicationException(string.Format(Resources.ErrorNoSeriennummerGeneratorDefined, artikel.Artikelnummer));
                seriennummerList.AddRange(generator.Generate(conn, trans, artikel.Mandant, artikel, sn, anzahlSeriennummern, cacheSeriennummernGenerated));
            }
            else
                seriennummerList.Add(sn);


            // Guards against a generator that returns an empty sequence.
            if (!seriennummerList.Any())
                throw new Exception("Seriennummern für Artikel " + artikel.Artikelnummer + " konnte nicht erzeugt werden.");

            // Each item from the generation path is trimmed and gets its release status
            // initialised within the same transaction.
            foreach (var serieNr in seriennummerList)
            {
                serieNr.Seriennummer = serieNr.Seriennummer.Trim();
                FreigabeFunctions.InitFreigabeStatus(conn, trans, artikel.Mandant, artikel, serieNr);
            }

            return seriennummerList;
        }

        /// <summary>
        /// Without a caller cache a fresh empty list is passed, so only the database lookup stops
        /// duplicates.
        /// </summary>
        public static IEnumerable<SeriennummerItem> GenerateSeriennummern(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel,
            SeriennummerItem seriennummer, int anzahlSeriennummern)
        {
            return GenerateSeriennummern(conn, trans, artikel, seriennummer, anzahlSeriennummern, 
                new List<belnetor.Shared.Data.SeriennummerItem>());
        }
        
        public static IEnumerable<SeriennummerItem> GenerateSeriennummern(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel, 
            int auspraegungId, int anzahlSeriennummern)
        {
            // Creates an item for the given Auspraegung with null for all remaining values, then
            // runs the full path above.
            SeriennummerItem seriennummer = SeriennummerData.Create(conn, trans, artikel.Mandant, artikel.Artikelnummer, auspraegungId,
                null, null,null, null, null);
            return GenerateSeriennummern(conn, trans, artikel, seriennummer, anzahlSeriennummern);
        }

        private static ISeriennummerGenerator GetGenerator(IDbConnection conn, IDbTransaction trans, ArtikelItem artikel)
        {
            // A missing USER_SeriennummerRegel value becomes 0 before the cast to
            // SeriennummerRegeln.
            SeriennummerRegeln regel = (SeriennummerRegeln)artikel.UserDefinedFields["USER_SeriennummerRegel"].GetValue<int>().GetValueOrDefault();
            if (regel == SeriennummerRegeln.None)
            {
                // With no rule, the shared sequential generator is used only if the Mandant's
                // boolean property 250209299 is set (default false); otherwise null is returned
                // and the caller throws.
                if (MandantPropertyManager.GetBoolValue(conn, trans, artikel.Mandant, 250209299, false))
                    return new SeriennummerGenGemeinsamFortlaufend();
                return null;
            }
            if (regel == SeriennummerRegeln.Gemeinsam)
            {
                // For Gemeinsam, the Mandant int property 250209233 equal to 2 selects the
                // sequential generator; any other value, including the default 0, selects
                // SeriennummerGenPlatzHalter.
                if (MandantPropertyManager.GetIntValue(conn, trans, artikel.Mandant, 250209233, 0) == 2)
                {
                    return new SeriennummerGenGemeinsamFortlaufend();
                }
                else
                {
                    return new SeriennummerGenPlatzHalter();
                }
            }
            if (regel == SeriennummerRegeln.Nummerisch)
                return new SeriennummerGenFortlaufend();
            if (regel == SeriennummerRegeln.MaterialSeriennummerToFertigSeriennummer)
                return new SeriennummerGenMaSeriennummerToFertigmeldung();
            // Any other rule yields null, which makes GenerateSeriennummern throw.
            return null;
        }
    }

    /// <summary>
    /// Builds numbers from a database counter surrounded by article and Mandant prefixes and
    /// suffixes.
    /// </summary>
    public class SeriennummerGenGemeinsamFortlaufend : ISeriennummerGenerator
    {
        public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern)
        {
            return Generate(conn, transaction, manId, artikel, seriennummer, anzahlSeriennummern,
                new List<belnetor.Shared.Data.SeriennummerItem>());
            
        }
        
        public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, 
            int anzahlSeriennummern, List<belnetor.Shared.Data.SeriennummerItem> cacheSeriennummernGenerated)
        {
            if(anzahlSeriennummern == 0) anzahlSeriennummern = 1;
            if(cacheSeriennummernGenerated == null) cacheSeriennummernGenerated = new List<belnetor.Shared.Data.SeriennummerItem>();
            string sortenMatrix = "Seriennummer_*";
            string sn = null;
            var newList = new List<SeriennummerItem>();
            int counter = 0;
            
            string snPraefixArtikel = artikel.UserDefinedFields["USER_SeriennummerPraefix"].GetString();
            string snSuffixArtikel = artikel.UserDefinedFields["USER_SeriennummerSuffix"].GetString();
            // Prefixes and suffixes are read once before the loop; null values concatenate as
            // empty strings.
            string snPraefixMandant = MandantPropertyManager.GetValue(conn, transaction, manId, 250209234, null);
            string snSuffixMandant = MandantPropertyManager.GetValue(conn, transaction, manId, 250209235, null);
            
            do
            {
                // Every pass, including one whose candidate is then rejected, requests a fresh
                // value for "Seriennummer_*".
                sn = SeriennummerDataFunctions.GetSeriennummernTan(conn, transaction, sortenMatrix, manId,1).ToString();

                // Order is article prefix, Mandant prefix, number, Mandant suffix, article suffix;
                // for example "A", "M", 17, "m", "a" gives "AM17ma".
                sn = snPraefixArtikel + snPraefixMandant + sn + snSuffixMandant + snSuffixArtikel;
                // A cache hit falls through the empty branch to the while test, so the next pass
                // simply draws another value; the list is only read here.
                if(cacheSeriennummernGenerated.Any(f=>f.Artikelnummer == artikel.Artikelnummer && 
                                                      f.AuspraegungId == seriennummer.AuspraegungId && f.Seriennummer == sn))
                {
                }
                else
                {
                    if (SeriennummerDataFunctions.SeriennummerExists(conn, transaction, manId, artikel.Artikelnummer,
                        seriennummer.AuspraegungId, sn))
                    {
                        // counter stays unchanged, so the loop draws a new value and tries again.
                        continue;
                    }

                    SeriennummerItem newSeNo = seriennummer.Clone();
                    newSeNo.Seriennummer = sn;
                    newList.Add(newSeNo);
                    counter++;
                }
            } while (counter < anzahlSeriennummern);

            return newList;
            
        }
    }
    
    /// <summary>
    /// Reuses serial numbers of material consumed in a production order for the finished article.
    /// </summary>
    public class SeriennummerGenMaSeriennummerToFertigmeldung : ISeriennummerGenerator
    {
        public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId,
            ArtikelItem artikel, SeriennummerItem seriennummer, int anzahlSeriennummern)
        {
            return Generate(conn, transaction, manId, artikel, seriennummer, anzahlSeriennummern,
                new List<belnetor.Shared.Data.SeriennummerItem>());
        }
        
        public IEnumerable<SeriennummerItem> Generate(IDbConnection conn, IDbTransaction transaction, short manId, ArtikelItem artikel, SeriennummerItem seriennummer, 
            int anzahlSeriennummern, List<belnetor.Shared.Data.SeriennummerItem> cacheSeriennummernGenerated)
        {
            // The count is placed directly into the TOP clause, so zero is raised to one first.
            if(anzahlSeriennummern == 0) anzahlSeriennummern = 1;
            //Hole die Matschinenseriennummern via Kunde und Materialteile und übernehme diese SNr falls die zum Fertigartikel noch nicht existieren
            string sqlGetMaSeriennummerNoSrnExist = $"select top {anzahlSeriennummern} sMA.* from ELBELORPpsRueckmeldungen r with (readuncommitted)" +
                " inner join ELBELORPpsRueckmeldungenSerienNr rs with (readuncommitted) on r.Mandant = rs.Mandant and r.RueckmeldungID = rs.RueckmeldungID " + 
                " inner join abaSeriennummern sMA with (readuncommitted)  on r.Mandant = sMA.Mandant and r.Artikelnummer = sMA.Artikelnummer and " +
                " r.AuspraegungID = sMA.AuspraegungID and rs.Seriennummer = sMA.Seriennummer "+
                " inner join ELBELORPpsFaBelegePositionen fbp with (readuncommitted) on r.Mandant = fbp.Mandant and r.Artikelnummer = fbp.RessourceNummer and " +
                " r.AuspraegungID = fbp.AuspraegungID and fbp.BelID = r.BelID "+
                " where r.mandant = @mandant and r.BelId = @belid and r.Typ = 2 and ISNULL(fbp.USER_UebernahmeSeriennummerInFertigartikel, 0) = -1 "+
                " and not exists (select 1 from abaSeriennummern sFA where sFA.Mandant = sMA.Mandant and sFA.Artikelnummer = @artikelnummer and sFA.Seriennummer = sMA.Seriennummer) " + 
                " order by r.RueckmeldungId desc";
            string errorMsg = "Keine Rückmeldungen im FA {0} vorhanden für die Übernahme der Seriennummer in das Fertigprodukt '{1}'.";
            errorMsg = string.Format(errorMsg,seriennummer.FaBelId.GetValueOrDefault(),artikel.Artikelnummer);

            var materialSeriennummerItemsNotExistingInFA = conn.QueryWithUserFields<SeriennummerItem>(
                sqlGetMaSeriennummerNoSrnExist, new
                {
                    mandant = manId,
                    belId = seriennummer.FaBelId.GetValueOrDefault(),
                    artikelnummer = seriennummer.Artikelnummer
                },
                transaction,
                true);

            // Anything but exactly the requested row count throws, so a partial match returns
            // nothing; asking for 3 when only 2 material numbers qualify fails.
            if (materialSeriennummerItemsNotExistingInFA == null ||
                materialSeriennummerItemsNotExistingInFA.Count() != anzahlSeriennummern)
                throw new Exception(errorMsg);

            // Rows come back under the material's article number and are moved to the finished
            // article; their other columns stay those of the material record.
            foreach (var item in materialSeriennummerItemsNotExistingInFA)
                item.Artikelnummer = seriennummer.Artikelnummer; //muss auf Fertigmeldungs-Artnr gesetzt werden
            
            return materialSeriennummerItemsNotExistingInFA;
        }
    }
}
