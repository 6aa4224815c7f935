/*
 * Works out which pallet label reports, printers and copy counts apply to a pallet, and adjusts
 * the resulting list before printing. Label settings are read from user fields at three levels:
 * the article, the customer or supplier account, and the account-specific article rows. The
 * list-building GetForArtikel overload applies these levels in that order to build at most two
 * print configurations. Settings for parent pallets and mixed pallets come from mandant properties
 * instead. A caller can then pass the list to UpdatePrinterByConfigOL, which swaps printers per
 * user and computer, and to AddCopyPrinters, which appends one-copy duplicates for an extra
 * printer.
 */
using System.Collections.Generic;
using System.Data;
using System.Text;
using Dapper;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Holds no state; every lookup runs on the connection and transaction the caller passes in, so
    /// the caller owns opening, committing and disposing them.
    /// </summary>
    public static class PalDruckConfigData
    {
        /// <summary>
        /// Gibt die PalDruckConfig eines Artikels zurück (steht in der ELBELORArtikel)
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="artikelnummer"></param>
        /// <returns></returns>
        public static PalDruckConfig GetForArtikel(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer)
        {
            // Each column alias equals a PalDruckConfig property name so Dapper can map the
            // selected column by name; two aliases differ from their column name (Bericht becomes
            // Name, Ladungstraeger becomes LadungstraegerKz).
            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT tA.USER_PalettenetikettName PalettenetikettName");
            sb.Append(", tA.USER_PalettenetikettDrucker PalettenetikettDrucker");
            sb.Append(", tA.USER_PalettenetikettAnzahl PalettenetikettAnzahl");
            sb.Append(", tA.USER_PalettenetikettName2 PalettenetikettName2");
            sb.Append(", tA.USER_PalettenetikettDrucker2 PalettenetikettDrucker2");
            sb.Append(", tA.USER_PalettenetikettAnzahl2 PalettenetikettAnzahl2");
            sb.Append(", tA.USER_PalettenetikettNameVk PalettenetikettNameVk");
            sb.Append(", tA.USER_PalettenetikettDruckerVk PalettenetikettDruckerVk");
            sb.Append(", tA.USER_PalettenetikettAnzahlVk PalettenetikettAnzahlVk");
            sb.Append(", tA.USER_VaterpalettenEtikettBericht VaterpalettenEtikettName");
            sb.Append(", tA.USER_VaterpalettenEtikettDrucker VaterpalettenEtikettDrucker");
            sb.Append(", tA.USER_VaterpalettenEtikettAnzahl VaterpalettenEtikettAnzahl");
            sb.Append(", tA.USER_VaterpalettenEtikettLadungstraeger VaterPalettenEtikettLadungstraegerKz");
            // The ReadUncommitted hint lets the read go ahead without waiting for locks held by
            // other transactions, so it can return rows those transactions have not committed yet.
            sb.Append(" FROM ELBELORArtikel tA WITH(ReadUncommitted)");
            sb.Append(" WHERE (tA.Mandant = @Mandant)" +
                " AND (tA.Artikelnummer = @Artikelnummer)");

            // QueryFirstOrDefault yields null when no article row matches mandant and article
            // number; the list-building overload checks for that before reading any field.
            return conn.QueryFirstOrDefault<PalDruckConfig>(sb.ToString(), new { Mandant = manId, Artikelnummer = artikelnummer }, trans);
        }
        /// <summary>
        /// Gibt die PalDruckConfig eines Artikels zurück (steht in der ELBELORArtikel)
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public static PalDruckConfig GetForArtikel(ArtikelItem item)
        {
            // Builds the same PalDruckConfig from an article item that is already loaded, with no
            // database round trip, using the same user field names as the SQL columns; texts are
            // read through GetString and counts as short.
            return new PalDruckConfig()
            {
                PalettenetikettName = item.UserDefinedFields["USER_PalettenetikettName"].GetString(),
                PalettenetikettName2 = item.UserDefinedFields["USER_PalettenetikettName2"].GetString(),
                PalettenetikettNameVk = item.UserDefinedFields["USER_PalettenetikettNameVk"].GetString(),
                VaterPalettenEtikettName = item.UserDefinedFields["USER_VaterpalettenEtikettBericht"].GetString(),

                PalettenetikettDrucker = item.UserDefinedFields["USER_PalettenetikettDrucker"].GetString(),
                PalettenetikettDrucker2 = item.UserDefinedFields["USER_PalettenetikettDrucker2"].GetString(),
                PalettenetikettDruckerVk = item.UserDefinedFields["USER_PalettenetikettDruckerVk"].GetString(),
                VaterPalettenEtikettDrucker = item.UserDefinedFields["USER_VaterpalettenEtikettDrucker"].GetString(),

                PalettenetikettAnzahl = item.UserDefinedFields["USER_PalettenetikettAnzahl"].GetValue<short>(),
                PalettenetikettAnzahl2 = item.UserDefinedFields["USER_PalettenetikettAnzahl2"].GetValue<short>(),
                PalettenetikettAnzahlVk = item.UserDefinedFields["USER_PalettenetikettAnzahlVk"].GetValue<short>(),
                VaterPalettenEtikettAnzahl = item.UserDefinedFields["USER_VaterpalettenEtikettAnzahl"].GetValue<short>(),
                VaterPalettenEtikettLadungstraegerKz = item.UserDefinedFields["USER_VaterpalettenEtikettLadungstraeger"].GetString()
            };
        }

        /// <summary>
        /// Gibt für einen Artikel, Kunden/Lieferant und Mandantenkonfiguration die Druckerkonfiguration zurück
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="artikelnummer"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="vk"></param>
        /// <param name="kto"></param>
        /// <returns></returns>
        public static List<DruckConfig> GetForArtikel(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, bool vk, string kto)
        {
            // config1 carries the main label and config2 the second label; each level below is fed
            // into them through OverwriteFrom, and the result holds zero, one or two entries.
            List<DruckConfig> l = new List<DruckConfig>();
            DruckConfig config1 = new DruckConfig();
            DruckConfig config2 = new DruckConfig();

            PalDruckConfig artConfig = GetForArtikel(conn, trans, manId, artikelnummer);
            if (artConfig != null)
            {
                config1.OverwriteFrom(new DruckConfig() { Report = artConfig.PalettenetikettName, Printer = artConfig.PalettenetikettDrucker, Quantity = artConfig.PalettenetikettAnzahl });
                // The sales variant is passed to config1 only when vk is true and only after the
                // standard label, so it is applied on top of it; config2 and the account levels
                // have no sales variant.
                if (vk) config1.OverwriteFrom(new DruckConfig() { Report = artConfig.PalettenetikettNameVk, Printer = artConfig.PalettenetikettDruckerVk, Quantity = artConfig.PalettenetikettAnzahlVk });

                // Parent pallet fields of the article row are not used here; they are served by
                // GetForVaterFromMandantProperties and the other GetForArtikel overloads.
                config2.OverwriteFrom(new DruckConfig() { Report = artConfig.PalettenetikettName2, Printer = artConfig.PalettenetikettDrucker2, Quantity = artConfig.PalettenetikettAnzahl2 });
            }
            // For a null or blank kto, both account lookups return null, so only the article level
            // takes part.
            PalDruckConfig ktConfig = GetForKto(conn, trans, manId, kto);
            if (ktConfig != null)
            {
                // The account level is applied after the article level, and the account-article
                // level below comes last, so the most specific source is always the final one
                // passed to OverwriteFrom.
                config1.OverwriteFrom(new DruckConfig() { Report = ktConfig.PalettenetikettName, Printer = ktConfig.PalettenetikettDrucker, Quantity = ktConfig.PalettenetikettAnzahl });
                config2.OverwriteFrom(new DruckConfig() { Report = ktConfig.PalettenetikettName2, Printer = ktConfig.PalettenetikettDrucker2, Quantity = ktConfig.PalettenetikettAnzahl2 });
            }
            PalDruckConfig ktArtConfig = GetForArtikelKto(conn, trans, manId, artikelnummer, auspraegungId, kto);
            if (ktArtConfig != null)
            {
                config1.OverwriteFrom(new DruckConfig() { Report = ktArtConfig.PalettenetikettName, Printer = ktArtConfig.PalettenetikettDrucker, Quantity = ktArtConfig.PalettenetikettAnzahl });
                config2.OverwriteFrom(new DruckConfig() { Report = ktArtConfig.PalettenetikettName2, Printer = ktArtConfig.PalettenetikettDrucker2, Quantity = ktArtConfig.PalettenetikettAnzahl2 });
            }

            // A configuration whose Report is null, empty or whitespace after all three levels is
            // dropped, so config2 only appears if some level supplies a second label report.
            if (!string.IsNullOrWhiteSpace(config1.Report)) l.Add(config1);
            if (!string.IsNullOrWhiteSpace(config2.Report)) l.Add(config2);

            return l;
        }

        /// <summary>
        /// Gibt die PalDruckConfig eines Artikels basierend auf Kunden-/Lieferantenartikel zurück
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="artikelnummer"></param>
        /// <param name="auspraegungId"></param>
        /// <param name="kto"></param>
        /// <returns></returns>
        public static PalDruckConfig GetForArtikelKto(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, string kto)
        {
            // Without an account there is no customer or supplier row to match, so the query is
            // skipped and null returned.
            if (string.IsNullOrWhiteSpace(kto)) return null;

            StringBuilder sb = new StringBuilder();
            sb.Append("SELECT tA.USER_PalettenetikettName PalettenetikettName");
            sb.Append(", tA.USER_PalettenetikettDrucker PalettenetikettDrucker");
            sb.Append(", tA.USER_PalettenetikettAnzahl PalettenetikettAnzahl");
            sb.Append(", tA.USER_PalettenetikettName2 PalettenetikettName2");
            sb.Append(", tA.USER_PalettenetikettDrucker2 PalettenetikettDrucker2");
            sb.Append(", tA.USER_PalettenetikettAnzahl2 PalettenetikettAnzahl2");
            // The customer table is matched on Kunde and the supplier table below on Lieferant,
            // both against the same kto, article number and AuspraegungID.
            sb.Append(" FROM ELBELORArtikelKunden tA WITH(ReadUncommitted)");
            sb.Append(" WHERE (tA.Mandant = @Mandant)" +
                " AND (tA.Artikelnummer = @Artikelnummer)" +
                " AND (tA.AuspraegungID = @AuspraegungID)" +
                " AND tA.Kunde = @Kto");
            // UNION merges rows that are equal in all six columns, so a customer row and a
            // supplier row with identical settings count once.
            sb.Append(" UNION");
            sb.Append(" SELECT tA.USER_PalettenetikettName PalettenetikettName");
            sb.Append(", tA.USER_PalettenetikettDrucker PalettenetikettDrucker");
            sb.Append(", tA.USER_PalettenetikettAnzahl PalettenetikettAnzahl");
            sb.Append(", tA.USER_PalettenetikettName2 PalettenetikettName2");
            sb.Append(", tA.USER_PalettenetikettDrucker2 PalettenetikettDrucker2");
            sb.Append(", tA.USER_PalettenetikettAnzahl2 PalettenetikettAnzahl2");
            sb.Append(" FROM ELBELORArtikelLieferant tA WITH(ReadUncommitted)");
            sb.Append(" WHERE (tA.Mandant = @Mandant)" +
                " AND (tA.Artikelnummer = @Artikelnummer)" +
                " AND (tA.AuspraegungID = @AuspraegungID)" +
                " AND tA.Lieferant = @Kto");

            // Returns the first row of the combined result, or null if neither table has a match.
            return conn.QueryFirstOrDefault<PalDruckConfig>(sb.ToString(), new { Mandant = manId, AuspraegungID = auspraegungId, Artikelnummer = artikelnummer, Kto = kto }, trans);
        }

        /// <summary>
        /// Gibt die PalDruckConfig eines Kontos zurück
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="kto"></param>
        /// <returns></returns>
        public static PalDruckConfig GetForKto(IDbConnection conn, IDbTransaction trans, short manId, string kto)
        {
            // Same guard as GetForArtikelKto: a blank account means no account-level settings.
            if (string.IsNullOrWhiteSpace(kto)) return null;

            StringBuilder sb = new StringBuilder();
            sb.Append(" SELECT tA.USER_PalettenetikettName PalettenetikettName");
            sb.Append(", tA.USER_PalettenetikettDrucker PalettenetikettDrucker");
            sb.Append(", tA.USER_PalettenetikettAnzahl PalettenetikettAnzahl");
            sb.Append(", tA.USER_PalettenetikettName2 PalettenetikettName2");
            sb.Append(", tA.USER_PalettenetikettDrucker2 PalettenetikettDrucker2");
            sb.Append(", tA.USER_PalettenetikettAnzahl2 PalettenetikettAnzahl2");
            sb.Append(" FROM ELBELORKontokorrent tA WITH(ReadUncommitted)");
            sb.Append(" WHERE (tA.Mandant = @Mandant)" +
                " AND tA.Kto = @Kto");

            // Only the six standard and second label columns are selected, so the sales and parent
            // pallet properties of the result stay at their defaults.
            return conn.QueryFirstOrDefault<PalDruckConfig>(sb.ToString(), new { Mandant = manId, Kto = kto }, trans);
        }

        /// <summary>
        /// Parent pallet labels come only from three mandant properties (report, printer,
        /// quantity); no article or account level can change them here.
        /// </summary>
        public static DruckConfig GetForVaterFromMandantProperties(IDbConnection conn, IDbTransaction trans, short manId)
        {
            return new DruckConfig()
            {
                Report = MandantPropertyManager.GetValue(conn, trans, manId, 250203955),
                Printer = MandantPropertyManager.GetValue(conn, trans, manId, 250203954),
                Quantity = MandantPropertyManager.GetShortValue(conn, trans, manId, 250203956)
            };
        }

        /// <summary>
        /// Mixed pallets also use only mandant properties, and unlike the parent pallet they carry
        /// a Preview flag as well.
        /// </summary>
        public static DruckConfig GetForMischpalette(IDbConnection conn, IDbTransaction trans, short manId)
        {
            return new DruckConfig()
            {
                Report = MandantPropertyManager.GetValue(conn, trans, manId, 250203926),
                Printer = MandantPropertyManager.GetValue(conn, trans, manId, 250203925),
                Quantity = MandantPropertyManager.GetShortValue(conn, trans, manId, 250203927),
                Preview = MandantPropertyManager.GetBoolValue(conn, trans, manId, 250203928)
            };
        }

        /// <summary>
        /// Aktualisiert den Drucker nach der Art Drucker konfigurieren
        /// </summary>
        /// <param name="conn"></param> 
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="user"></param>
        /// <param name="computerName"></param>
        /// <param name="config"></param> 
        private static void UpdatePrinterByConfigOL(IDbConnection conn, IDbTransaction trans, short manId, string user, string computerName, DruckConfig config)
        {
            // Looks up a printer for this user, computer and report name.
            string drucker = belnetor.Shared.Data.DruckConfigData.DruckerByDruckerKonfigOL(conn, trans, manId, user, computerName, config.Report);
            // A blank lookup result leaves the printer found by the earlier resolution unchanged.
            if (!string.IsNullOrWhiteSpace(drucker)) config.Printer = drucker;
        }

        /// <summary>
        /// Aktualisiert den Drucker nach der Art Drucker konfigurieren
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="manId"></param>
        /// <param name="trans"></param>
        /// <param name="user"></param>
        /// <param name="computerName"></param>
        /// <param name="configs"></param>
        public static void UpdatePrinterByConfigOL(IDbConnection conn, IDbTransaction trans, short manId, string user, string computerName, List<DruckConfig> configs)
        {
            // This mandant property switches the per-user printer lookup on or off for the
            // mandant.
            short printRights = MandantPropertyManager.GetShortValue(conn, trans, manId, 250203964);
            // With the value 0 every configuration keeps its printer; any other value lets each
            // entry of the list be updated in place.
            if (printRights == 0) return;
            //Update
            configs.ForEach(c => UpdatePrinterByConfigOL(conn, trans, manId, user, computerName, c));
        }

        /// <summary>
        /// 5.01: Gibt die Information, ob ein Drucker für Kopien zu berücksichtigen ist zurück
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param> 
        /// <returns></returns>
        public static string DruckerKopien(IDbConnection conn, IDbTransaction trans, short manId)
        { 
            // The copy printer is only returned while this switch is on, so the returned string is
            // null whenever copying is off.
            bool aktiv = MandantPropertyManager.GetBoolValue(conn, trans, manId, 250203965);
            if (!aktiv) return null; 

            // Even when the switch is on, the stored printer name may be blank, which
            // AddCopyPrinters treats the same as off.
            return MandantPropertyManager.GetValue(conn, trans, manId, 250203966);
        }
        /// <summary>
        /// 5.01: Copy der Druckerkonfiguration an einen zusätzlichen Drucker durchführen
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="trans"></param>
        /// <param name="manId"></param>
        /// <param name="configs"></param>
        public static List<DruckConfig> AddCopyPrinters(IDbConnection conn, IDbTransaction trans, short manId, List<DruckConfig> configs)
        {
            // If UpdatePrinterByConfigOL runs after this method, the copies share their originals'
            // report names and can have their copy printer replaced as well.
            string printer1 = DruckerKopien(conn, trans, manId);
            // Standard ist, dass nicht kopiert wird
            if (string.IsNullOrWhiteSpace(printer1)) return configs;

            // Each original is followed by its copy, for example [A qty 2, B qty 3] becomes [A qty
            // 2, A' qty 1 on the copy printer, B qty 3, B' qty 1 on the copy printer].
            List<DruckConfig> returnConfigs = new List<DruckConfig>();

            foreach (DruckConfig config in configs)
            {
                // Original einfügen
                returnConfigs.Add(config);
                // kopie einfügen
                DruckConfig copyConfig = config.Clone();
                // Drucker ersetzen
                copyConfig.Printer = printer1;
                // Anzahl der Kopien auf 1 setzen
                copyConfig.Quantity = 1;
                // Kopie einfügen
                returnConfigs.Add(copyConfig);
            }

            // Here a new list is returned; the original config objects in it are the same
            // instances as in the input list.
            return returnConfigs;
        }

    }
}
