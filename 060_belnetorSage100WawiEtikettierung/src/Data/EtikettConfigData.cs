/*
 * Resolves which report, printer and quantity factors a label print uses, and writes report and
 * printer choices back. Configurations come from a per-user row in USysabaUser keyed by processing
 * mode, from per-article or per-account rows in abaArtikelEtikettenBerichtDrucker, and from
 * document-type columns in the purchase or sales document type tables. The public Get overloads
 * merge these into EtikettConfig lists, and GetEtikettenAnzahl with GetEtikettenFaktor turns one
 * configuration and a quantity into a label count. The Save overloads update existing rows and
 * insert none.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Data
{
    using belnetor.Sage100.Wawi.Etikettierung.Entities;
    using belnetor.Shared.Data;
    using Dapper;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Wawi.Tools;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Text;
    using belnetor.Sage100.Integration.Data;
    using Renlarex.Core.Data;

    public static class EtikettConfigData
    {
        #region Public methods

        /// <summary>
        /// Calls the full overload with readArtikelStamm false and no article number, account or
        /// variant, so article labels get the user's program configuration with factors taken from
        /// any row whose article number and account are both null.
        /// </summary>
        public static IEnumerable<EtikettConfig> Get(IDbConnection conn, IDbTransaction trans, short manId, string username, EtikettModes etikettMode, EtikettTypen etikettType)
        {
            return Get(conn, trans, manId, username, etikettMode, etikettType, false);
        }

        /// <summary>
        /// Builds the article list (configArtikel) only for article labels, always reads the user's
        /// program list, then copies article factors onto the program entries. With
        /// readArtikelStamm set for article labels, the result is the article entries, topped up
        /// from the article master and then from the program list, filtered to entries naming a
        /// report or printer; otherwise the program list is returned.
        /// </summary>
        public static IEnumerable<EtikettConfig> Get(IDbConnection conn, IDbTransaction trans, short manId, string username, EtikettModes etikettMode, EtikettTypen etikettType, bool readArtikelStamm, string artikelnummer = null, int auspraegungId = 0, string kto = null)
        {
            var configArtikel = new List<EtikettConfig>();
            if(etikettType == EtikettTypen.Artikel)
                configArtikel = Get(conn, trans, manId, artikelnummer, auspraegungId, kto, etikettMode)?.ToList() ?? new List<EtikettConfig>();
            
            // The user query returns at most one row; a null result becomes an empty list so the
            // loops below need no null checks.
            var configProgramm = Get(conn, trans, manId, username, etikettMode)?.ToList();
            if (configProgramm == null)
                configProgramm = new List<EtikettConfig>();

            IEnumerable<EtikettConfig> result;
            if (etikettType == EtikettTypen.Artikel)
            {
                foreach (var item in configProgramm)
                {
                    // Only the first article entry supplies the factors and Standardanzahl; its
                    // Report and Printer are not copied, so the user's report and printer are
                    // kept.
                    var eConf = configArtikel.FirstOrDefault();
                    if (eConf != null)
                    {
                        item.Faktor = eConf.Faktor;
                        item.FaktorEK = eConf.FaktorEK;
                        item.FaktorPPS = eConf.FaktorPPS;
                        item.FaktorVK = eConf.FaktorVK;
                        item.Standardanzahl = eConf.Standardanzahl;
                    }
                }
            }

            if ((etikettType == EtikettTypen.Artikel) && readArtikelStamm)
            {
                // Article master rows without an account are added when no article entry exists or
                // some entry names neither report nor printer.
                if (!configArtikel.Any() || configArtikel.Any(p => string.IsNullOrWhiteSpace(p.Report) && string.IsNullOrWhiteSpace(p.Printer)))
                {
                    var configArtikelStamm = Get(conn, trans, manId, artikelnummer, auspraegungId);
                    if (configArtikelStamm != null && configArtikelStamm.Any())
                        configArtikel.AddRange(configArtikelStamm);
                }

                // If the list is still empty or still holds an entry with neither report nor
                // printer, the program entries are appended as the last fallback; blank entries
                // remain until the filter below.
                if (!configArtikel.Any() || configArtikel.Any(p => string.IsNullOrWhiteSpace(p.Report) && string.IsNullOrWhiteSpace(p.Printer)))
                    configArtikel.AddRange(configProgramm);

                // Only entries naming a report or a printer survive, so the result can mix article
                // and program entries; if none qualify, an empty list is returned.
                result = configArtikel.Any(p => !string.IsNullOrWhiteSpace(p.Report) || !string.IsNullOrWhiteSpace(p.Printer)) ? 
                    configArtikel.Where(p => !string.IsNullOrWhiteSpace(p.Report) || !string.IsNullOrWhiteSpace(p.Printer)) : 
                    new List<EtikettConfig>();
            }
            else
            {
                // Non-article labels, and article labels without readArtikelStamm, get the program
                // list, which for article labels already carries the copied factors.
                result = configProgramm;
            }

            return result;
        }

        /// <summary>
        /// Reads the user's stored report and printer for the given processing mode, which is bound
        /// as the Bearbeitungsart parameter.
        /// </summary>
        private static IEnumerable<EtikettConfig> Get(IDbConnection conn, IDbTransaction trans, short manId, string username, EtikettModes etikettMode)
        {
            var sql = new StringBuilder();
            sql.Append("SELECT Top 1 t1.BerichtName AS Report");
            sql.Append(", t1.DruckerName AS Printer");
            sql.Append(" FROM USysabaUser t1 WITH(ReadUncommitted)");
            sql.Append(" WHERE (t1.Mandant = @Mandant) AND (t1.UserName = @UserName) AND (t1.Bearbeitungsart = @Bearbeitungsart) ");

            var param = new { Mandant = manId, UserName = username, Bearbeitungsart = etikettMode };

            var result = conn.Query<EtikettConfig>(sql.ToString(), param, trans);

            // Defaults for each row: Standardanzahl 0 makes GetEtikettenAnzahl compute the count
            // from the quantity, and factors of 1 give one label per unit unless article factors
            // are copied over later.
            result.ForEach(p =>
            {
                p.Id = 1;
                p.Standardanzahl = 0;
                p.Anzahl = 1;
                p.Faktor = 1;
                p.FaktorEK = 1;
                p.FaktorVK = 1;
                p.FaktorPPS = 1;
            });

            return result;
        }

        /// <summary>
        /// Reads report and printer from the purchase document type table when erfassungsart is
        /// Einkauf and from the sales table for any other value, matching on the document type
        /// code. Any exception yields an empty list instead of being thrown.
        /// </summary>
        public static IEnumerable<EtikettConfig> Get(Mandant mandant, string belegkennzeichen, Erfassungsart erfassungsart)
        {
            try
            {
                var result = new List<EtikettConfig>();

                if (erfassungsart == Erfassungsart.Einkauf)
                {
                    var sql = @"select USER_EtikettBericht as Report, USER_EtikettDrucker as Printer from KHKEKBelegarten where Kennzeichen = @belegkennzeichen";

                    result = mandant.MainDevice.Query<EtikettConfig>(sql, new { belegkennzeichen }).ToList();
                    result.ForEach(p =>
                    {
                        p.Id = 1;
                        // Standardanzahl 1 makes GetEtikettenAnzahl return one label per
                        // configuration unless ignoreStandardanzahl is set.
                        p.Standardanzahl = 1;
                        p.Faktor = 1;
                        p.FaktorEK = 1;
                        p.FaktorVK = 1;
                        p.FaktorPPS = 1;
                    });

                    
                    return result;
                }
                else
                {
                    var sql = @"select USER_EtikettBericht as Report, USER_EtikettDrucker as Printer from KHKVKBelegarten where Kennzeichen = @belegkennzeichen";

                    result = mandant.MainDevice.Query<EtikettConfig>(sql, new { belegkennzeichen }).ToList();
                    result.ForEach(p =>
                    {
                        p.Id = 1;
                        p.Standardanzahl = 1;
                        p.Faktor = 1;
                        p.FaktorEK = 1;
                        p.FaktorVK = 1;
                        p.FaktorPPS = 1;
                    });

                    return result;
                }
            }
            catch(Exception)
            {
            }
            

            return new List<EtikettConfig>();
        }

        /// <summary>
        /// Reads the article master rows whose account is null and maps them to EtikettConfig, with
        /// Anzahl starting at the row's Standardanzahl.
        /// </summary>
        private static IEnumerable<EtikettConfig> Get(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId)
        {
            var config = new List<EtikettConfig>();

            var config2 = GetStammdaten(conn, trans, manId, artikelnummer, auspraegungId, string.Empty);
            config2.ForEach(p => config.Add(new EtikettConfig { Id = p.Id, Report = p.Bericht, Printer = p.Drucker, Anzahl = p.Standardanzahl, 
                Standardanzahl = p.Standardanzahl, Faktor = p.Faktor, FaktorEK = p.FaktorEK, FaktorVK = p.FaktorVK, FaktorPPS = p.FaktorPPS }));

            return config;
        }

        /// <summary>
        /// Looks up rows from most to least specific: article with account, then article without
        /// account, then account rows with a null article number. The first lookup returning any
        /// row wins; when all three are empty the result is an empty list.
        /// </summary>
        private static IEnumerable<EtikettConfig> Get(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string kto, EtikettModes etikettMode)
        {
            List<EtikettStammdatenConfig> config = new List<EtikettStammdatenConfig>();
            
            config = GetStammdaten(conn, trans, manId, artikelnummer, auspraegungId, kto);
            if (config == null || !config.Any())
            {
                config = GetStammdaten(conn, trans, manId, artikelnummer, auspraegungId, string.Empty);
            }

            if (config == null || !config.Any())
            {
                // The null auspraegungId becomes 0 in GetStammdaten, where it is not used because
                // the article number is blank.
                config = GetStammdaten(conn, trans, manId, string.Empty, null, kto);
            }

            var ergebnis = new List<EtikettConfig>();
            config.ForEach(p => ergebnis.Add(new EtikettConfig { Id = p.Id, Report = p.Bericht, Printer = p.Drucker, Anzahl = p.Standardanzahl,
                Standardanzahl = p.Standardanzahl, Faktor = p.Faktor, FaktorEK = p.FaktorEK, FaktorVK = p.FaktorVK, FaktorPPS = p.FaktorPPS }));

            return ergebnis;
        }

        /// <summary>
        /// A non-zero Standardanzahl wins unless ignoreStandardanzahl is set; otherwise the count
        /// is menge times the mode's factor, rounded up. Example: Standardanzahl 0, mode EkBeleg,
        /// FaktorEK 0.5 and menge 3 give Ceiling(1.5) = 2 labels.
        /// </summary>
        public static int GetEtikettenAnzahl(EtikettConfig configItem, EtikettModes etikettMode, decimal menge, bool ignoreStandardanzahl = false)
        {
            if (!ignoreStandardanzahl)
                if (configItem.Standardanzahl != 0)
                    return configItem.Standardanzahl;

            var faktor = GetEtikettenFaktor(configItem, etikettMode);
            return Math.Ceiling(menge * faktor).ToInt32();
        }

        public static decimal GetEtikettenFaktor(EtikettConfig configItem, EtikettModes etikettMode)
        {
            decimal faktor;
            switch (etikettMode)
            {
                case EtikettModes.EkBeleg:
                    faktor = configItem.FaktorEK;
                    break;

                case EtikettModes.VkBeleg:
                    faktor = configItem.FaktorVK;
                    break;

                // All three production modes share FaktorPPS.
                case EtikettModes.FaBeleg:
                case EtikettModes.FaBelegPos:
                case EtikettModes.FaFertigmeldung:
                    faktor = configItem.FaktorPPS;
                    break;

                // Every other mode uses the general Faktor.
                default:
                    faktor = configItem.Faktor;
                    break;
            }

            return faktor;
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, short manId, string username, EtikettConfig config, EtikettModes etikettMode)
        {
            Save(conn, trans, manId, username, config.Report, config.Printer, etikettMode);
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, short manId, string username, string report, string printer, EtikettModes etikettMode)
        {
            // Updates the user's row for this mode; if no such row exists, the statement changes
            // nothing and no row is created.
            var sql = "UPDATE USysabaUser SET BerichtName = @BerichtName, DruckerName = @DruckerName" +
                " WHERE (Mandant = @Mandant) AND (UserName = @UserName) AND (Bearbeitungsart = @Bearbeitungsart) ";
            var param = new { Mandant = manId, UserName = username, Bearbeitungsart = etikettMode, BerichtName = report, DruckerName = printer };

            conn.Execute(sql, param, trans);
        }

        public static void Save(IDbConnection conn, IDbTransaction trans, short manId, EtikettConfig config)
        {
            Save(conn, trans, manId, config.Id, config.Report, config.Printer);
        }

        /// <summary>
        /// Overwrites report and printer of one abaArtikelEtikettenBerichtDrucker row chosen by
        /// client and Id.
        /// </summary>
        public static void Save(IDbConnection conn, IDbTransaction trans, short manId, int configId, string bericht, string drucker)
        {
            // Nothing is written unless both values are non-blank, so this method cannot clear
            // either field.
            if (string.IsNullOrWhiteSpace(bericht) || string.IsNullOrWhiteSpace(drucker))
                return;

            var sql = "UPDATE abaArtikelEtikettenBerichtDrucker SET Bericht = @Bericht, Drucker = @Drucker WHERE Mandant = @Mandant and Id = @ConfigId";
            var param = new { Mandant = manId, ConfigId = configId, Bericht = bericht, Drucker = drucker };

            conn.Execute(sql, param, trans);
        }
        #endregion Public methods

        #region Private methods

        /// <summary>
        /// A blank article number selects rows whose Artikelnummer is null and ignores the variant,
        /// and a blank account selects rows whose Kto is null. Each combination of inputs thus hits
        /// its own set of rows instead of widening the search.
        /// </summary>
        private static List<EtikettStammdatenConfig> GetStammdaten(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int? auspraegungId, string kto)
        {
            var sql = "select * from abaArtikelEtikettenBerichtDrucker with(ReadUncommitted) where Mandant = @Mandant";
            if (!string.IsNullOrWhiteSpace(artikelnummer))
                sql += " and Artikelnummer = @Artikelnummer and AuspraegungId = @AuspraegungId";
            else
                sql += " and Artikelnummer is null";

            if (!string.IsNullOrWhiteSpace(kto))
                sql += " and Kto = @Kto";
            else
                sql += " and Kto is null";

            // A null auspraegungId is bound as 0.
            var param = new { Mandant = manId, Artikelnummer = artikelnummer, AuspraegungId = auspraegungId.GetValueOrDefault(), Kto = kto };

            var result = conn.Query<EtikettStammdatenConfig>(sql, param, trans).ToList();

            return result;
        }

        #endregion Private methods
    }
}
