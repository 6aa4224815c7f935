/*
 * Reads pending rows of abaPalettenEtiketten (not imported, status 0), filling gaps from the
 * referenced production order and its article. Afterwards each row is marked as imported (status
 * 1) or failed (status 2). Get orders rows by their effective processing mode and loads the
 * article for every row that has an article number. Both update methods take a row out of Get's
 * filter, so a processed row is not returned again.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport
{
    public static class TableImportData
    {
        public static List<TableImportItem> Get(Mandant mandant)
        {
            // When VerarbeitungModus is 0, the legacy VerarbeitungMode is mapped: NULL or 0 gives
            // 1, 1 gives 2, 2 gives 4, and anything else gives 0. For example, Modus 0 with Mode 1
            // gives 2. Charge, Artikelnummer and PlatzId fall back to the production order.
            // AuspraegungID is the order's when the row has no article number, and otherwise the
            // row's value or 0. The article join goes through the order's article number, so
            // without a matching order both MengenArt columns are 0.
            string sql =
                "select " +
                    "p.ID, " +
                    "p.Mandant, " +
                    "p.ProdAuftragNr, " +
                    "p.MaschinenNr, " +
                    "p.Menge, " +
                    "p.MengeMode as MengeMode, " +
                    "p.Drucker, " +
                    "p.Versandeinheit, " +
                    "p.Seriennummer, " +
                    "isnull(p.Charge, b.USER_ChargePalVorlage) as Charge, " +
                    "p.Verfallsdatum, " +
                    "p.VerarbeitungMode, " +
                    "p.RueckmeldungTyp, " +
                    "case p.VerarbeitungModus " +
                        "when 0 then " +
                            "case isnull(p.VerarbeitungMode, 0) " +
                                "when 0 then 1 " +
                                "when 1 then 2 " +
                                "when 2 then 4 " +
                                "else 0 " +
                            "end " +
                        "else p.VerarbeitungModus " +
                    "end as VerarbeitungModus, " +
                    "p.ErstelltAm, " +
                    "p.IstImportiert, " +
                    "p.ImportiertAm, " +
                    "p.Status, " +
                    "p.Fehler, " +
                    "isnull(p.Artikelnummer, b.Artikelnummer) as Artikelnummer, " +
                    "case isnull(p.Artikelnummer, '') when '' then b.AuspraegungID else isnull(p.AuspraegungId, 0) end as AuspraegungID, " +
                    "case isnull(p.PlatzID, 0) when 0 then b.PlatzId else p.PlatzID end AS PlatzId, " +
                    "isnull(a.USER_MengeartHandelseinheit, 0) as MengenArtHandelseinheitVE, " +
                    "isnull(a.USER_MengeartVerbrauchereinheit, 0) as MengenArtVerbrauchereinheitVE " +
                "from abaPalettenEtiketten p with (readuncommitted) " +
                "left join ELBELORPpsFaBelege b with (readuncommitted) on p.Mandant = b.Mandant and p.ProdAuftragNr = b.BelId " +
                "left join ELBELORArtikel a with (readuncommitted) on a.Mandant = b.Mandant and a.Artikelnummer = b.Artikelnummer " +
                "where p.Mandant = @Mandant and isnull(p.IstImportiert, 0) = 0 and isnull(p.Status, 0) = 0 " +
                "order by " +
                    "case p.VerarbeitungModus ";

            // The ORDER BY repeats the same CASE as the select, so rows come out ascending by
            // effective mode. This string continues the "case p.VerarbeitungModus " that ends the
            // previous string.
            sql +=
                "when 0 then " +
                    "case isnull(p.VerarbeitungMode, 0) " +
                        "when 0 then 1 " +
                        "when 1 then 2 " +
                        "when 2 then 4 " +
                        "else 0 " +
                    "end " +
                "else p.VerarbeitungModus " +
            "end";

            var tableItems = mandant.MainDevice.Query<TableImportItem>(sql: sql, param: new
            {
                Mandant = mandant.Id,
            }).ToList();

            // An article number that cannot be found throws and aborts the whole Get.
            tableItems.ForEach(i => RefreshDetails(mandant, i));

            return tableItems;

        }

        public static void UpdateImportiertKennzeichen(Mandant mandant, TableImportItem item)
        {
            // Status 1 and IstImportiert -1 both exclude the row from Get. The values worked out
            // during processing are written back, and ImportiertAm takes the database server's
            // time.
            string sql =
                "update abaPalettenEtiketten " +
                    "set Status = 1, IstImportiert = -1, ImportiertAm = GetDate(), Versandeinheit = @Versandeinheit, Charge = @Charge, Verfallsdatum = @Verfallsdatum, Fehler = @Fehler, " +
                    "Seriennummer = @Seriennummer " +
                "where Mandant = @Mandant and ID = @ID";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, item.ID, item.Versandeinheit, item.Charge, item.Verfallsdatum, item.Fehler, item.Seriennummer });
        }

        public static void UpdateFehler(Mandant mandant, TableImportItem item)
        {
            // Status 2 keeps the row out of Get. IstImportiert stays unset, so the error text
            // remains on a row that was never imported.
            string sql =
                "update abaPalettenEtiketten " +
                    "set Status = 2, Fehler = @Fehler " +
                "where Mandant = @Mandant and ID = @ID";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, item.ID, item.Fehler });
        }

        private static void RefreshDetails(Mandant mandant, TableImportItem item)
        {
            // Rows without any article number, neither on the row nor on the order, keep
            // ArtikelItem null instead of failing.
            if (string.IsNullOrWhiteSpace(item.Artikelnummer)) return;

            item.ArtikelItem = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, item.Artikelnummer, true);
            if (item.ArtikelItem == null) throw new OfficeLineException("Artikel " + item.Artikelnummer + " kann nicht gefunden werden.");
        }
    }
}
