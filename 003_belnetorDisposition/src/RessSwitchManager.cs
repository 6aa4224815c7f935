/*
 * Init stores connection, transaction and client for the template lookup, so it must run before
 * any switch. SwitchAuftragModeDate picks the orders due by date, and SwitchAuftrag replaces each
 * one with a copy of its article's template that takes over the order's quantities, priority,
 * level and dates.
 */
using System;
using System.Data;
using System.Linq;

namespace belnetor.Disposition
{
    /// <summary>
    /// Replaces a production order's resource list by the switch template of its article
    /// (abaProcDisAutoDispoPpsSwitchAuftraegeTemplate): by date for orders that start on or after the
    /// template's PpsRessourceErsetztDatum, or when the resource's stock is exhausted.
    /// </summary>
    public class RessSwitchManager
    {
        private IDbConnection _conn;
        private IDbTransaction _trans;
        private short _manId;

        public void Init(IDbConnection conn, IDbTransaction trans, short manId)
        {
            _conn = conn;
            _trans = trans;
            _manId = manId;
        }

        public void SwitchAuftragModeDate(AutoDispoItemCollection auftraege)
        {
            // The candidates are listed before any switch, so replacements made by SwitchAuftrag
            // do not change the set being walked; an order whose Sollstarttermin equals
            // PpsRessourceErsetztDatum is switched.
            foreach (var item in auftraege.Flattern().Where(a => a.PpsRessourceErsetztDatum != null && a.Sollstarttermin >= a.PpsRessourceErsetztDatum).ToList())
                SwitchAuftrag(auftraege, item, RessListeSwitchMode.Date);
        }

        /// <summary>
        /// True only when the order was replaced; false when it was already switched, has no
        /// template, or is not found in its owning list.
        /// </summary>
        public bool SwitchAuftrag(AutoDispoItemCollection auftraege, AutoDispoItem item, RessListeSwitchMode mode)
        {
            // An order is switched once.
            if (item.SwitchAuftrag)
                return false;

            var template = AutoDispoData.GetSwitchAuftraegTemplate(_conn, _trans, _manId, item.Artikelnummer, item.AuspraegungID.GetValueOrDefault(), item.Variante);
            if (template == null)
                return false;

            // Top-level orders sit in the collection itself, sub-orders in their parent's
            // SubItems.
            var owner = item.Parent == null ? auftraege : item.Parent.SubItems;
            var index = owner.IndexOf(item);
            if (index < 0)
                return false;

            var switched = template.Clone(item.Parent);
            // A top-level copy gets new keys; a sub-order's copy keeps the order's HauptId and its
            // parent's InternalId, so it stays under the same parent.
            if (item.Parent == null)
                switched.SetNewKeys();
            else
                switched.SetNewKeys(item.HauptId, item.Parent.InternalId);
            switched.Menge = item.Menge;
            switched.UmrechnungsFaktor = item.UmrechnungsFaktor;
            switched.Prioritaet = item.Prioritaet;
            switched.SetFaEbene(item.FaEbene.GetValueOrDefault());
            switched.SetSollMenge(item.Sollmenge.GetValueOrDefault());
            switched.SetSollEndTermin(item.Sollendetermin.GetValueOrDefault());
            // A switch by load with no date set records today.
            switched.PpsRessourceErsetztDatum = item.PpsRessourceErsetztDatum ?? DateTime.Today;
            switched.Meldung = mode == RessListeSwitchMode.Date ? "Ressource ersetzt (Datum)" : "Ressource ersetzt (Auslastung)";
            // This flag makes a later call for the same order return false at the first check.
            switched.SwitchAuftrag = true;

            // Writing at the same index keeps the order's place among its siblings.
            owner[index] = switched;
            return true;
        }
    }
}
