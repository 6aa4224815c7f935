using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using belnetor.Sage100.Wawi.Konditionen.Entities;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Konditionen

{
    public class KonditionList : KeyedCollection<string, KonditionAbfItem>
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }

        /// <summary>
        /// CollectionKey must be unique, or adding the item throws.
        /// </summary>
        protected override string GetKeyForItem(KonditionAbfItem item)
        {
            return item.CollectionKey;
        }

        private ApplicationStateInfo _errors = new ApplicationStateInfo();

        /// <summary>
        /// A null Betrag counts as 0, and an empty list totals 0.
        /// </summary>
        public decimal GetBetragRechnungswirksam => this.Where(k => k.KonditionTyp == Constants.KonditionTyp.Rechnungswirksam).Sum(k => k.Betrag ?? 0);

        public decimal GetBetragRechnungsUnwirksam => this.Where(k => k.KonditionTyp == Constants.KonditionTyp.RechnungsUnwirksam).Sum(k => k.Betrag ?? 0);

        public ApplicationStateInfo Errors { get => _errors; set => _errors = value; }

        public void AddRange(IEnumerable<KonditionAbfItem> items)
        {
            foreach (var item in items.ToList()) Add(item);
        }

        /// <summary>Removes every condition that matches.</summary>
        public void Remove(System.Func<KonditionAbfItem, bool> match)
        {
            foreach (var item in this.Where(match).ToList()) Remove(item);
        }

        public bool IsIdentical(KonditionList identicalTo, params Constants.KonditionTyp[] konditionTypes) 
        {
            // types to compare
            var toCheckList = konditionTypes == null ? this.ToList() : this.Where(k => konditionTypes.Contains(k.KonditionTyp.GetValueOrDefault())).ToList();
            var otherList = konditionTypes == null ? identicalTo.ToList() : identicalTo.Where(k => konditionTypes.Contains(k.KonditionTyp.GetValueOrDefault())).ToList();
            // Both lists are filtered to the requested types before their counts are compared.
            if (toCheckList.Count != otherList.Count) return false;
            // Only checks that each KonditionID here also occurs in identicalTo, so duplicate IDs
            // can let two differing lists pass.
            if (toCheckList.Where(p => !otherList.Any(l => p.KonditionID == l.KonditionID)).Any()) return false;
            return true;
        }

        public void ResetVKKey()  // Das Angebot hat einen Kondition mit dem Key 12, wird das Dokument neu erstellt, exestiert vll eine Position im MA-Verkauf die dort schon eine Kondition hat -> Fehler bei Speichern. Daher muss der Key auf 0 gesetzt werden.
        {
            foreach (var item in this)
            {
                // Setting BelPosID to 0 unlinks every condition from its line, so saving into a
                // new document does not clash with an existing position's condition.
                item.BelPosID = 0;
            }
        }
    }
}
