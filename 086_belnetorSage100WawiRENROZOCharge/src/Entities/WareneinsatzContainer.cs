/*
 * Holds the goods usage of one article, variant id and batch in two directions, In and Out, each
 * with its own job id, plus a timestamp and a parameter bag.
 */
using System.Collections.Generic;
using ParameterBag = Renlarex.OfficeLine.Shared.ParameterBag;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities
{
    public class WareneinsatzContainer
    {
        private readonly ParameterBag _bag;

        public WareneinsatzContainer()
        {
            _bag = new ParameterBag();
            // Both lists are created here and have no setter, so they are never null and callers
            // fill them by adding items.
            WareneinsatzIn = new List<WareneinsatzItem>();
            WareneinsatzOut = new List<WareneinsatzItem>();
        }

        public ParameterBag Bag => _bag;

        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }
        public int JobIdIn { get; set; }
        public int JobIdOut { get; set; }
        public IList<WareneinsatzItem> WareneinsatzIn { get; }
        public IList<WareneinsatzItem> WareneinsatzOut { get; }
        public byte[] Timestamp { get; set; }
    }
}
