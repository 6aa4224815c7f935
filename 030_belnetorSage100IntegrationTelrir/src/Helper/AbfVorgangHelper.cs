/*
 * Marks the Vorgänge of a purchase or sales Beleg and its open positions as fulfilled or done. The
 * overload taking a Beleg ID picks the VK or EK tables from the Erfassungsart and uses a query
 * only to decide whether any linked Vorgang is still unfulfilled. If one is, it loads the Beleg
 * and hands it to the overload taking a Beleg, which sets each unfulfilled Vorgang to fulfilled
 * and closes each open position.
 */
using System.Linq;

using belnetor.Sage100.Integration.Data;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel.Helper
{
    /// <summary>
    /// Klasse für die Bearbeitung von Abverkaufs- und Einkaufsvorgängen in MVU-Dateien
    /// </summary>
    public static class AbfVorgangHelper
    {
        #region Methoden
        
        /// <summary>
        /// Erledigt alle Vorgangspositionen vom übergebenen Beleg
        /// </summary>
        /// <param name="mandant">Mandant</param>
        /// <param name="belId">Beleg ID</param>
        /// <param name="erfassungsart">Erfassungsart vom Beleg</param>
        public static void VorgangErledigen(Mandant mandant , int belId , Erfassungsart erfassungsart)
        {
            // Every Erfassungsart other than VK uses the EK tables.
            var belegTable = erfassungsart == Erfassungsart.VK ? "KHKVKBelege" : "KHKEKBelege";
            var vorgangTable = erfassungsart == Erfassungsart.VK ? "KHKVKVorgaenge" : "KHKEKVorgaenge";
            var vorgangBelegTable = erfassungsart == Erfassungsart.VK ? "KHKVKBelegeVorgaenge" :"KHKEKBelegeVorgaenge";
            
            // Vorgänge whose GGErfuellt is -1 are left out. The returned IDs only decide whether
            // there is any work left.
            var query = $"select distinct bv.VorId from {vorgangBelegTable} bv with (readuncommitted) " +
                $" inner join {vorgangTable} v with (readuncommitted) on v.Mandant = bv.Mandant and v.VorId = bv.VorId " +
                $"inner join {belegTable} b with (readuncommitted) on b.Mandant = bv.Mandant and b.BelId = bv.BelId "+
                $"where bv.Mandant = @manId and bv.BelId = @belId and v.GGErfuellt != -1";

            var vorgaenge = mandant.MainDevice.Query<int>(query, new { manId = mandant.Id, belId = belId }, buffered: true);
            if (vorgaenge == null || vorgaenge.Count() == 0) return;
            
            Beleg tmpBeleg = new Beleg(mandant, erfassungsart);
            // If the Beleg cannot be loaded, the method returns without changing anything.
            if (!tmpBeleg.Load(belId)) return;
            
            VorgangErledigen(mandant, tmpBeleg);
        }
        
        /// <summary>
        /// Erledigt alle Vorgangspositionen vom übergebenen Beleg
        /// </summary>
        /// <param name="mandant">Mandant</param>
        /// <param name="beleg">Beleg</param>
        public static void VorgangErledigen(Mandant mandant , Beleg beleg)
        {
            beleg.Vorgaenge.ForEach(v => { if (!v.IstErfuellt) BelegVorgang.SetErfuellt(mandant , beleg.Erfassungsart , v.Handle , true); });
            // ToList takes a snapshot of the open positions first, because
            // VorgangsPositionErledigen sets IstErledigt, which is the flag this filter tests.
            beleg.Positionen.Where(p => !p.IstErledigt).ToList().ForEach(p => VorgangsPositionErledigen(mandant, p));
        }

        private static void VorgangsPositionErledigen(Mandant mandant, BelegPosition belPos)
        {
            // The in-memory flag is set first, then the Vorgang position and the Beleg position
            // are each closed in the database through single-element handle arrays.
            belPos.IstErledigt = true;
            TelrirelVorgangData.VorgangPositionenErledigen(mandant, new[] { belPos.VorgangspositionsHandle }, belPos.Parent.Erfassungsart);
            AbfBelegPositionData.BelegPositionErledigen(mandant, new[] { belPos.HandleNew }, belPos.Parent.Erfassungsart);
        }
        
        #endregion
        
    }
}
