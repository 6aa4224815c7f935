/*
 * Finds a related document that shares the given document's reference document and whose address
 * carries a Konsi-Lager movement type. The SQL query returns the candidate ids. Each candidate is
 * then loaded in full, and its address record is checked in turn.
 */
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.KonsiLager.Data
{
    /// <summary>
    /// Datenzugriff für Beleg
    /// </summary>
    public static class BelegData
    {
        public static Beleg GetKonsibelegFromReferenzbeleg(Mandant mandant, Beleg beleg)
        {
            // Purchase documents are read from KHKEKBelege. Every other Erfassungsart is read from
            // KHKVKBelege.
            string vtypBeleg = beleg.Erfassungsart == Erfassungsart.Einkaufsbeleg ? "KHKEKBelege" : "KHKVKBelege";
            // Excluding beleg's own Kennzeichen leaves out beleg itself and its same-kind
            // siblings. The descending BelId order makes the highest id the first candidate
            // checked.
            var query = $"select BelId from {vtypBeleg} where Mandant = @manId and ReferenzBelId = @referenzBelId and Belegkennzeichen != @belegkennzeichen order by BelId desc";
            var belegIds = mandant.MainDevice.Query<int>(query, new
            {
                manId = mandant.Id,
                referenzBelId = beleg.HandleReferenzbeleg,
                belegkennzeichen = beleg.Kennzeichen,
            });

            var belegDataProvider = new AbfBelegDataProvider();
            foreach (int belegId in belegIds)
            {
                // Each candidate is fully loaded before its address is checked.
                var kBeleg = belegDataProvider.GetBeleg(mandant, beleg.Erfassungsart, belegId, true);
                var konsiLagerAdresse = KonsiLagerAdresseData.Get(mandant, kBeleg);
                if(konsiLagerAdresse != null && !string.IsNullOrWhiteSpace(konsiLagerAdresse.LagerBewegungsart))
                    return kBeleg;
            }

            // Returns null when the query finds no ids, or when no candidate's address has a
            // non-blank LagerBewegungsart.
            return null;
        }
    }
}
