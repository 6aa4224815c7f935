/*
 * Holds one Sonderfreigabe entry of a charge as a local copy of the same-named
 * ChargeSonderfreigabeItem, together with its own ParameterBag; the copying constructor fills it
 * by reflection.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for the ChargeSonderfreigabeItem class in the belnetor.RVB.
    /// </summary>
    public class ChargeSonderfreigabeItem
    {
        private readonly ParameterBag _bag;

        public ChargeSonderfreigabeItem()
        {
            _bag = new ParameterBag();
        }

        /// <summary>
        /// The fully qualified parameter type names the other class of the same name; the bag is
        /// created first through this().
        /// </summary>
        public ChargeSonderfreigabeItem(belnetor.RENROZO.Chargen.ChargeSonderfreigabeItem item)
            : this()
        {
            CopyValues(item);
        }

        public ParameterBag Bag { get { return _bag; } }

        public int Sonderfreigabe { get; set; }

        public string Bezeichnung { get; set; }
        
        public bool? Aktiv { get; set; }

        public string FreigabeBearbeiter { get; set; }

        public DateTime? FreigabeDatum { get; set; }

        public DateTime? StatusDatum { get; set; }

        public string StatusBearbeiter { get; set; }

        public byte[] Timestamp { get; set; }

        public void CopyValues(belnetor.RENROZO.Chargen.ChargeSonderfreigabeItem item)
        {
            // Copies the matching properties from the source by reflection and converts nothing
            // itself, so Aktiv and the dates keep whatever ReflectionHelper assigns.
            ReflectionHelper.CopyProperties(item, this);
        }
    }
}
