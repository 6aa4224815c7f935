/*
 * Extends the charge-hierarchy usage item with a parameter bag that is not mapped to SQL. Both
 * copying constructors chain to this(), so the bag exists before properties are copied in by
 * reflection.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities
{
    public class WareneinsatzItem : WareneinsatzChargenHierarchieItem
    {
        /// <summary>
        /// Readonly, so it is assigned only in the parameterless constructor.
        /// </summary>
        private readonly ParameterBag _bag;

        public WareneinsatzItem()
        {
            _bag = new ParameterBag();
        }

        public WareneinsatzItem(WareneinsatzChargenHierarchieItem item) : this()
        {
            ReflectionHelper.CopyProperties(item, this);
        }

        /// <summary>The same from a row of the goods-usage table (025's WareneinsatzItem).</summary>
        public WareneinsatzItem(belnetor.RENROZO.Chargen.Wareneinsatz.WareneinsatzItem item) : this()
        {
            ReflectionHelper.CopyProperties(item, this);
        }

        [SqlIgnoreProperty()]
        public ParameterBag Bag { get => _bag; }
    }
}
