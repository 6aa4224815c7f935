/*
 * Keeps production order documents in a dictionary keyed by string. Existing orders are keyed by
 * their document ID. Newly created standard-variant orders are keyed by article number plus
 * position handle, or position UUID when there is no handle. A new order is flagged as a demand
 * coverer through a user field, and only flagged existing orders are kept in the cache.
 */
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    public class FaBelegeCache : Dictionary<string, Beleg>
    {
        public FaBelegeCache()
        {
        }

        /// <summary>
        /// The cache is checked first, so a flagged order is loaded from the database only once per
        /// cache instance.
        /// </summary>
        public Beleg GetFa(Mandant man, int faBelId)
        {
            if (ContainsKey(faBelId.ToString()))
                return this[faBelId.ToString()];

            Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg fertigungsAuftrag = PpsData.GetFabeleg(man, faBelId);

            // Only orders flagged as demand coverers are cached; any other order is returned
            // without being cached.
            if (!ConversionHelper.ToBoolean(fertigungsAuftrag.get_UserDefinedField("USER_IstVerfuegbarkeitBedarfsdecker")))
                return fertigungsAuftrag;

            Add(faBelId.ToString(), fertigungsAuftrag);

            return fertigungsAuftrag;
        }

        public Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg GetNewFaStandardVariante(Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
        {
            return GetNewFaStandardVariante(man, belPos.Artikelnummer, belPos.AuspraegungsHandle, PpsData.GetPpsVariante(man, belPos), belPos.HandleNew, belPos.BelPosUuid());
        }

        public Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg GetNewFaStandardVariante(Mandant man, BelegPosition belPos)
        {
            // Production order positions pass an empty UUID, so their key depends only on the
            // resource number and the position handle.
            return GetNewFaStandardVariante(man, belPos.RessourceNummer, belPos.AuspraegungsHandle, PpsData.GetPpsVariante(man, belPos), belPos.BelegPositionsHandle, String.Empty);
        }

        /// <summary>
        /// Add throws when the key already exists, so each position can get only one new order per
        /// cache. The demand-coverer flag is set on the cached object after it is added, so any
        /// later lookup of that entry sees the flag.
        /// </summary>
        private Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg GetNewFaStandardVariante(Mandant man, string artikelnummer, int auspraegungId, string variante, int belPosId, string belPosUuid)
        {
            var fa = PpsData.GetFabeleg(man, artikelnummer, auspraegungId, variante);
            if (fa == null)
                throw new OfficeLineException(25020, "Fertigungsauftrag erzeugen fehlgeschlagen!");

            if (belPosId > 0)
                Add($"{artikelnummer}_{belPosId}", fa);
            else
                Add(artikelnummer + "_" + belPosUuid, fa);

            fa.UserDefinedFields["USER_IstVerfuegbarkeitBedarfsdecker"].Value = true;

            return fa;
        }
    }
}
