// Own missing logic of 095/096/097: the load carriers of one document, sorted by who caused them
// (automatic from the pallets, delivery, return); kept in the document's GARRITIX properties and as JSON.
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Paletten;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public class LadungstraegerContainer
    {
        public LadungstraegerCollection LtAuto { get; set; } = new LadungstraegerCollection();
        public LadungstraegerCollection LtLief { get; set; } = new LadungstraegerCollection();
        public LadungstraegerCollection LtRueck { get; set; } = new LadungstraegerCollection();

        /// <summary>
        /// Adds the load carriers of the given pallets to the automatic list (counts of the same carrier and type add up).
        /// </summary>
        public void RefreshLadungstraegerAuto(IEnumerable<PaletteItem> paletten)
        {
            foreach (var lt in paletten.Where(p => p != null).SelectMany(p => p.LadungstraegerCol))
            {
                if (LtAuto.Contains(lt.CollectionKey))
                {
                    LtAuto[lt.CollectionKey].Anzahl += lt.Anzahl;
                    continue;
                }
                var auto = lt.Clone();
                auto.Verursacher = LadungstraegerVerursacher.Automatisch;
                LtAuto.Add(auto);
            }
        }

        public IEnumerable<LadungstraegerItem> GetAll() => LtAuto.Concat(LtLief).Concat(LtRueck);
    }
}
