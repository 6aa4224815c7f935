/*
 * Looks up individual OfficeLine records scoped to a mandant: article suppliers, accounts, process
 * positions, production order positions, the mandant address, and demand-causer link lists. Each
 * method passes man.Id together with its keys to the matching entity set. The supplier lookup
 * tries the variant's main supplier and then its last supplier. The replenishment time helpers
 * build on that lookup.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Lager;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using System;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    public static class EntityData
    {
        /// <summary>
        /// The entity key order is supplier, article, mandant, variant.
        /// </summary>
        public static ArtikelLieferantItem GetArtikelVariantLieferantItem(Mandant man, string artikel, int auspraegungId, string lieferant)
        {
            return man.MainDevice.Entities.ArtikelLieferant.GetItem(lieferant, artikel, man.Id, auspraegungId);
        }

        /// <summary>
        /// If no record exists for the main supplier, it retries with the last supplier. It returns
        /// null only when both lookups find nothing.
        /// </summary>
        public static ArtikelLieferantItem GetArtikelLieferantItem(Mandant man, BelegPosition belPos)
        {
            var artikelLieferantItem = GetArtikelVariantLieferantItem(man, belPos.Artikelnummer, belPos.AuspraegungsHandle, belPos.ArtikelVariant(man).Hauptlieferant);

            if (artikelLieferantItem == null)
                artikelLieferantItem = GetArtikelVariantLieferantItem(man, belPos.Artikelnummer, belPos.AuspraegungsHandle, belPos.ArtikelVariant(man).LetzterLieferant);

            return artikelLieferantItem;
        }

        /// <summary>
        /// Resolves the supplier record itself before applying the replenishment-time rule.
        /// </summary>
        public static Int16 GetArtkelWiederbeschaffungszeit(Mandant man, BelegPosition belPos)
        {
            var artikelLieferantItem = GetArtikelLieferantItem(man, belPos);

            return GetArtkelWiederbeschaffungszeit(man, belPos, artikelLieferantItem);
        }

        /// <summary>
        /// A supplier value above 0 wins. Otherwise the variant's own value is used, or 0 when it
        /// has none. For example, supplier 0 and variant 14 gives 14, and no supplier record with a
        /// variant of null gives 0.
        /// </summary>
        public static Int16 GetArtkelWiederbeschaffungszeit(Mandant man, BelegPosition belPos, ArtikelLieferantItem artLieferantItem)
        {
            if (artLieferantItem is object && artLieferantItem.WiederbeschaffungszeitValue > 0)
                return artLieferantItem.WiederbeschaffungszeitValue;

            return belPos.ArtikelVariant(man).Wiederbeschaffungszeit.GetValueOrDefault();
        }

        /// <summary>
        /// Selects the address reference record with fixed clause values for category, reference,
        /// function and owner. Only the mandant varies between calls.
        /// </summary>
        public static AdressenverweiseItem GetMandantAdresse(Mandant man)
        {
            var parameter = new Renlarex.OfficeLine.Data.QueryParameterList();
            parameter.AddClauseParameter("Mandant", man.Id);
            parameter.AddClauseParameter("Kategorie", 1);
            parameter.AddClauseParameter("Verweis", "Mandant");
            parameter.AddClauseParameter("Funktion", "*");
            parameter.AddClauseParameter("Eigentuemer", "-1");
            return man.MainDevice.Entities.Adressenverweise.GetItem(parameter);
        }

        public static KontokorrentItem GetKontokorrentItem(Mandant man, string kto)
        {
            return man.MainDevice.Entities.Kontokorrent.GetItem(kto, man.Id);
        }

        public static VKVorgaengePositionenItem GetVorPositionItem(Mandant man, int vorPosId)
        {
            return man.MainDevice.Entities.VKVorgaengePositionen.GetItem(vorPosId, man.Id);
        }

        public static Renlarex.OfficeLine.Data.Entities.Main.PpsFaBelegePositionenItem GetFaBelegPositionItem(Mandant man, int belPosId, int belId)
        {
            return man.MainDevice.Entities.PpsFaBelegePositionen.GetItem(belPosId, belId, man.Id);
        }

        /// <summary>
        /// Returns every link row whose causer type and causer ID match, with the enum cast to
        /// short for the query. Callers such as the demand-coverer lookup take only the first row.
        /// </summary>
        public static Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherSet GetDispostapelBedarfVerursacher(Mandant man, int belPosId, Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher verursacherTyp)
        {
            var parameter = new Renlarex.OfficeLine.Data.QueryParameterList();
            parameter.AddClauseParameter("Mandant", man.Id);
            parameter.AddClauseParameter("Verursachertyp", (short)verursacherTyp);
            parameter.AddClauseParameter("VerursacherID", belPosId);
            return man.MainDevice.Entities.DispostapelPositionenVerursacher.GetList(parameter);
        }

        /// <summary>
        /// Applies the same three-part filter to the purchase document link table.
        /// </summary>
        public static Renlarex.OfficeLine.Data.Entities.Main.EKBelegePositionenBedarfVerursacherSet GetEkBelegePositionenBedarfVerursacher(Mandant man, int belPosId, Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher verursacherTyp)
        {
            var parameter = new Renlarex.OfficeLine.Data.QueryParameterList();
            parameter.AddClauseParameter("Mandant", man.Id);
            parameter.AddClauseParameter("Verursachertyp", (short)verursacherTyp);
            parameter.AddClauseParameter("VerursacherID", belPosId);
            return man.MainDevice.Entities.EKBelegePositionenBedarfVerursacher.GetList(parameter);
        }
    }
}
