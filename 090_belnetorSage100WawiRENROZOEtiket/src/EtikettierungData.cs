/*
 * Loads label-printing items for production (PPS) orders and for purchase or sales documents,
 * writes the labeling state of production orders back to their header row, and finds the
 * production orders started at a workstation. Both loaders run one query mapped to
 * EtikettierungItem and then pass each row through RefreshDetails, which loads the article and
 * computes MengeVE. RefreshDetails throws OfficeLineException when an article is missing, so a
 * single unknown article aborts the whole load. Every statement filters by mandant.Id and runs on
 * mandant.MainDevice.
 */
using ArbeitsplatzEtikettierungStatus = belnetor.Sage100.Wawi.RENROZO.Etikettierung.EtikettierungStatus;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;
using belnetor.RENROZO;
using belnetor.RENROZO.Paletten;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    public static class EtikettierungData
    {
        // Define SQL for PPS Fertigung
        public static List<EtikettierungItem> GetPps(Mandant mandant, int belId)
        {
            // When the header fields are NULL, Arbeitsplatz and Printer fall back to the first
            // 'AG' position by BelPosId. MengeHandelseinheitenVE uses the header value unless it
            // is NULL or 0, and then the article's USER_VPVKUmrechnung. DezimalstellenVE picks the
            // article's decimal places by Mengenart: 0 gives Basis, 1 and 2 give VK, and 3 gives
            // Lager. Any other Mengenart value yields NULL.
            string sql =
                "select " +
                    "b.BelID, " +
                    "b.Artikelnummer, " +
                    "b.AuspraegungId, " +
                    "b.Bezeichnung1 as Matchcode, " +
                    "ISNULL(b.USER_StatusVEEtikettierung, 0) as Status, " +
                    "b.Fertigungmenge, " +
                    "b.Istmenge, " +
                    "b.PlatzID, " +
                    "b.USER_ChargePalVorlage as Charge, " +
                    "isnull(b.USER_ArbeitsplatzVEEtikettierung, " +
                    "(select top 1 bp.RessourceNummerAg from ELBELORPpsFaBelegePositionen bp with (readuncommitted) " +
                    "  where bp.Mandant = b.Mandant and bp.BelId = b.BelId and bp.RessourceTyp = 'AG' order by bp.BelPosId)) as Arbeitsplatz, " +
                    "isnull(b.USER_DruckerVEEtikettierung, " +
                    "(select top 1 bp.USER_DruckerVEEtikettierung from ELBELORPpsFaBelegePositionen bp with (readuncommitted) " +
                    "  where bp.Mandant = b.Mandant and bp.BelId = b.BelId and bp.RessourceTyp = 'AG' order by bp.belPosId)) as Printer, " +
                    "a.USER_PalettenetikettName as Report, " +
                    "a.USER_PalettenetikettAnzahl as AnzahlEtiketten, " +
                    // Optional, weil Fertigungsauftrag keine Mengenart unterstützen
                    "isnull(a.USER_MengeartHandelseinheit, 0) as MengenArtHandelseinheitenVE, " +
                    "case isnull(b.USER_MengeHandelseinheitVEEtikettierung, 0) when 0 then a.USER_VPVKUmrechnung else b.USER_MengeHandelseinheitVEEtikettierung end as MengeHandelseinheitenVE, " +
                    "case isnull(a.USER_MengeartHandelseinheit, 0) when 0 then a.DezimalstellenBasis when 1 then a.DezimalstellenVK when 2 then a.DezimalstellenVK when 3 then a.DezimalstellenLager end as DezimalstellenVE " +
                "from ELBELORPpsFaBelege b with (readuncommitted) " +
                "inner join ELBELORArtikel a with (readuncommitted) on a.Mandant = b.Mandant and a.Artikelnummer = b.Artikelnummer " +
                "where b.Mandant = @Mandant and b.BelId = @belId";

            // One row per production order, since only the header table is joined with ELBELORArtikel.
            var result = mandant.MainDevice.Query<EtikettierungItem>(sql, param: new { Mandant = mandant.Id, belId = belId }).ToList();

            // This runs for each loaded row, so the article lookup and the MengeVE calculation
            // happen before the list is returned.
            result.ForEach(i => RefreshDetails(mandant, i));

            return result;
        }

        // Define SQL for EK
        // Define SQL for VK
        public static List<EtikettierungItem> GetEkVk(Mandant mandant, int belId, int belPosId, EtikettierungBereich etikettierungBereich)
        {
            // Any Bereich other than EK is treated as VK. belType is spliced into the table names
            // but can only be one of these two literals.
            string belType = etikettierungBereich == EtikettierungBereich.EK ? "EK" : "VK";

            // Status and Istmenge are fixed at 0. Fertigungmenge is 0 when the whole document is
            // requested (belPosId 0); otherwise it is the batch quantity, or the position's base
            // quantity if there is no batch. The left join on the batch table gives one row per
            // batch of a position, or one row with a NULL Charge when the position has none.
            // Arbeitsplatz comes from the ELBELORMandanten entry with the fixed Eigenschaft id.
            // Unlike the PPS queries, no readuncommitted hints are used.
            string sql =
                "select " +
                    "b.BelID, " +
                    "bp.Artikelnummer, " +
                    "bp.AuspraegungID, " +
                    "bp.Bezeichnung1 as Matchcode, " +
                    "0 as Status, " +
                    "case @belPosId when 0 then 0 else isnull(bpc.Menge, bp.MengeBasis) end as Fertigungmenge, " +
                    "0 as Istmenge, " +
                    "a.PlatzID, " +
                    "bpc.Charge, " +
                    "(select top 1 Wert from ELBELORMandanten m with (readuncommitted) " +
                    "   where m.Mandant = bp.Mandant and m.Eigenschaft = 250203932) as Arbeitsplatz, " +
                    "a.USER_PalettenetikettDrucker as Printer, " +
                    "a.USER_PalettenetikettName as Report, " +
                    "a.USER_PalettenetikettAnzahl as AnzahlEtiketten, " +
                    "isnull(a.USER_MengeartHandelseinheit, 0) as MengenArtHandelseinheitenVE, " +
                    "a.USER_VPVKUmrechnung as MengeHandelseinheitenVE, " +
                    "case isnull(a.USER_MengeartHandelseinheit, 0) when 0 then a.DezimalstellenBasis when 1 then a.DezimalstellenVK when 2 then a.DezimalstellenVK when 3 then a.DezimalstellenLager end as DezimalstellenVE " +
                "from ELBELOR" + belType + "Belege b " +
                "inner join ELBELOR" + belType + "BelegePositionen bp on bp.Mandant = b.Mandant and bp.BelID = b.BelID " +
                "inner join ELBELORArtikel a on a.Mandant = bp.Mandant and a.Artikelnummer = bp.Artikelnummer " +
                "left join ELBELOR" + belType + "BelegePositionenChargen bpc on bpc.Mandant = bp.Mandant and bpc.BelPosID = bp.BelPosID " +
                "where b.Mandant = @Mandant and b.BelId = @belId";

            // Only a positive belPosId narrows the result to one position; 0 or a negative value
            // loads every position of the document.
            if (belPosId > 0)
                sql += " and bp.BelPosID = @belPosId";

            var result = mandant.MainDevice.Query<EtikettierungItem>(sql, param: new { Mandant = mandant.Id, belId = belId, belPosId = belPosId }).ToList();

            result.ForEach(i => RefreshDetails(mandant, i));

            return result;
        }

        // Get started PPS Fertigung from arbeitsplatz
        public static List<int> GetStartedPps(Mandant mandant, string arbeitsplatz)
        {
            // Matches orders with status value 1 whose effective workstation equals arbeitsplatz.
            // The effective workstation is the header field or, if that is NULL, the first 'AG'
            // position, the same fallback GetPps uses. Only the BelIDs are returned.
            string sql =
                "select b.BelID " +
                "from ELBELORPpsFaBelege b with (readuncommitted) " +
                "where b.Mandant = @Mandant and ISNULL(b.USER_StatusVEEtikettierung, 0) = 1 and isnull(b.USER_ArbeitsplatzVEEtikettierung, " +
                  "(select top 1 bp.RessourceNummerAg from ELBELORPpsFaBelegePositionen bp with (readuncommitted) " +
                  "  where bp.Mandant = b.Mandant and bp.BelId = b.BelId and bp.RessourceTyp = 'AG' order by bp.BelPosId)) = @arbeitsplatz";

            var result = mandant.MainDevice.Query<int>(sql, param: new { Mandant = mandant.Id, arbeitsplatz = arbeitsplatz }).ToList();

            return result;
        }

        // Save Data to PPS
        public static void UpdateEtikettierDataPps(Mandant mandant, EtikettierungItem item)
        {
            // All four labeling fields are overwritten. A NULL Arbeitsplatz or Printer is stored
            // as NULL, so the next GetPps falls back to the first 'AG' position again.
            string sql =
                "update ELBELORPpsFaBelege " +
                    "set USER_StatusVEEtikettierung = @Status, USER_ArbeitsplatzVEEtikettierung = @Arbeitsplatz, USER_DruckerVEEtikettierung = @Printer, " +
                    "USER_MengeHandelseinheitVEEtikettierung = @MengeVE " +
                "where Mandant = @Mandant and BelId = @BelId";

            // Status is cast to short to match the smallint-style column written here.
            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, item.BelId, Status = (short)item.Status, item.Arbeitsplatz, item.Printer, item.MengeVE });
        }

        // Stop Etiketierung for PPS
        public static void StopEtikettierungPps(Mandant mandant, int[] belids)
        {
            // Only the status changes, so workstation, printer and VE quantity stay stored for a
            // later restart. All given BelIds are paused in one statement.
            string sql =
                "update ELBELORPpsFaBelege " +
                    "set USER_StatusVEEtikettierung = @Status " +
                "where Mandant = @Mandant and BelId in @belIds";

            mandant.MainDevice.Execute(sql, new { Mandant = mandant.Id, Status = (short)ArbeitsplatzEtikettierungStatus.Pausiert, belids = belids });
        }

        private static void RefreshDetails(Mandant mandant, EtikettierungItem item)
        {
            // The lookup uses MainDevice's real connection and transaction, so it reads inside the
            // same transaction as the query that produced the item.
            item.ArtikelItem = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, item.Artikelnummer, true);
            if (item.ArtikelItem == null) throw new OfficeLineException("Artikel " + item.Artikelnummer + " kann nicht gefunden werden.");

            var mengenCalculator = new MengenCalculator(item.ArtikelItem);

            // The requested VE quantity and the remaining quantity (given in Lager units) are both
            // converted to base units so they can be compared.
            var userMenge = mengenCalculator.GetMengeBasis(item.MengeHandelseinheitenVE, item.MengenArtHandelseinheitenVE);  // PPS hat noch kein Mandantenfeld vorgesehen (wir pflegen in Palettenetikettierung JE Einheit wie sie erfasst wird)
            var restMenge = mengenCalculator.GetMengeBasis(item.Restmenge, ArtikelMengenart.Lager);
            // The smaller value wins, so a VE never exceeds what is still open. For example, a
            // request of 50 against a remainder of 30 base units gives 30.
            var mengeBasis = restMenge < userMenge ? restMenge : userMenge;

            // Mengenart 0 keeps the base figure; every other Mengenart converts the base figure
            // back into that unit.
            switch (item.MengenArtHandelseinheitenVE)
            {
                case 0:
                    item.MengeVE = mengeBasis;
                    break;
                default:
                    item.MengeVE = mengenCalculator.GetMenge(mengeBasis, item.MengenArtHandelseinheitenVE);
                    break;
            }

            // A zero or negative result, for example from a negative remainder, is stored as
            // exactly 0.
            if (item.MengeVE <= 0) item.MengeVE = 0m;
        }
    }
}
