/*
 * Reads the warehouse stock of one article variant and batch and turns it into storage-bin
 * bookings for a batch cost correction. GetLagerBestaende queries the stock per bin together with
 * its batch rows and unit price. It builds one item per row, holding exactly one batch entry.
 * GetLagerbuchungen turns those items into bookings of the given movement type and prices each one
 * from the stock's unit price. It reuses article helpers through a dictionary keyed by article and
 * variant.
 */
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace belnetor.Sage100.Wawi.Chargenkosten.DataAccess
{
    public static class LagerData
    {
        /// <summary>
        /// Returns an empty list when no stock matches; a stock record with several batches yields
        /// one item per matching batch row.
        /// </summary>
        public static List<LagerPosWithArtikelEinzelpreis> GetLagerBestaende(Mandant man, string artikel, int auspraegungId, string charge)
        {
            var lagerBestaende = new List<LagerPosWithArtikelEinzelpreis>();
            StringBuilder sb1 = new StringBuilder();
            sb1.Append("select b.Mandant, b.Artikelnummer, b.AuspraegungID, bc.Charge, bc.Menge, b.PlatzID, b.BestandsID, b.Einzelpreis ");
            sb1.Append(" from ELBELORLagerplatzbestaende b with (readuncommitted) ");
            sb1.Append(" inner join ELBELORLagerplatzbestaendeChargen bc with (readuncommitted) ");
            sb1.Append(" on b.Mandant = bc.Mandant ");
            sb1.Append(" and b.BestandsID = bc.BestandsID ");
            sb1.Append(" WHERE b.Mandant = @Mandant");
            sb1.Append(" AND b.Artikelnummer = @Artikel");
            sb1.Append(" AND b.AuspraegungID = @AuspraegungID");
            sb1.Append(" AND bc.Charge = @Charge");

            var cmd1 = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb1.ToString());
            // The client id is bound as a short and the variant as an int, matching the typed
            // parameters of the command.
            cmd1.AppendInParameter("Mandant", typeof(short), man.Id);
            cmd1.AppendInParameter("Artikel", typeof(string), artikel);
            cmd1.AppendInParameter("AuspraegungID", typeof(int), auspraegungId);
            cmd1.AppendInParameter("Charge", typeof(string), charge);
            using (IGenericReader reader = cmd1.ExecuteReader())
            {
                while (reader.Read())
                {
                    var item = new LagerPosWithArtikelEinzelpreis() {
                        Artikelnummer = reader.GetString("Artikelnummer"),
                        AuspraegungId = reader.GetInt32("AuspraegungID"),
                        PlatzHandle = reader.GetInt32("PlatzID"),
                        BestandsHandle = reader.GetInt32("BestandsID"),
                        MengeBasis = reader.GetDecimal("Menge"),
                        ChargenCollection = new ChargenEintragCollection()
                    };
                    item.ChargenCollection.Add(new ChargenEintrag() { BestandsHandle = reader.GetInt32("BestandsID"), Charge = reader.GetString("Charge"), Menge = reader.GetDecimal("Menge") });
                    item.EinzelPreis = reader.GetDecimal("Einzelpreis");
                    lagerBestaende.Add(item);
                }
                return lagerBestaende;
            }
        }
        /// <summary>
        /// Each booking uses the stock's own bin as both source and target, and carries its stock
        /// handle so that it refers to the same stock record.
        /// </summary>
        public static List<belnetorLagerplatzBuchung> GetLagerbuchungen(Mandant man, List<LagerPosWithArtikelEinzelpreis> lagerPosList, Dictionary<string, ArtikelHelperOL> artHelpers, string bewegungsArt)
        {
            var lpBuchungList = new List<belnetorLagerplatzBuchung>();

            // Without a caller dictionary, a local one is created, so helpers are cached only for
            // the length of this call.
            if (artHelpers == null)
                artHelpers = new Dictionary<string, ArtikelHelperOL>();

            foreach (var lagerPosEntity in lagerPosList)
            {
                ArtikelHelperOL artHelper = GetArikelHelper(man, lagerPosEntity.Artikelnummer, lagerPosEntity.AuspraegungId, artHelpers);
                belnetorLagerplatzBuchung lpBuchung = LagerHelper.CreateLagerPlatzBuchung(man, artHelper, lagerPosEntity, bewegungsArt, "Chargenkostenkorrektur", lagerPosEntity.PlatzHandle, lagerPosEntity.PlatzHandle);
                lpBuchung.BestandsHandle = lagerPosEntity.BestandsHandle;
                // The cost price is the unit price times the quantity on the booking, for example
                // 2.50 times 4 gives 10.00, and the average purchase price is set to the unit
                // price.
                lpBuchung.Einstandspreis = lagerPosEntity.EinzelPreis * lpBuchung.MengeBasis;
                lpBuchung.MittlererEKPreis = lagerPosEntity.EinzelPreis;
                lpBuchungList.Add(lpBuchung);
            }
            return lpBuchungList;
        }

        private static ArtikelHelperOL GetArikelHelper(Mandant man, string artikel, int auspreageungId, Dictionary<string, ArtikelHelperOL> artHelpers)
        {
            // The key joins article and variant with a colon, for example "A100:3", so each
            // variant of an article gets its own helper.
            var key = $"{artikel}:{auspreageungId}";
            if (artHelpers.ContainsKey(key))
                return artHelpers[key];
            else
            {
                // The new helper is stored before it is returned, so later rows with the same
                // article and variant reuse it.
                var art = new ArtikelHelperOL(man, artikel, auspreageungId, null);
                artHelpers.Add(key, art);
                return art;
            }
        }
    }

}
