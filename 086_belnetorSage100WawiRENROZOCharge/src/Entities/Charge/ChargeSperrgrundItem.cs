/*
 * Holds one Sperrgrund entry of a charge as a local copy of the same-named ChargeSperrgrundItem,
 * together with its own ParameterBag; the copying constructor fills it by reflection and then sets
 * IstGesperrt separately.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for the ChargeSperrgrundItem class in the belnetor.RVB.
    /// </summary>
    public class ChargeSperrgrundItem
    {
        private readonly ParameterBag _bag;

        public ChargeSperrgrundItem()
        {
            _bag = new ParameterBag();
        }

        /// <summary>
        /// Calls this() first so the bag exists before the values are copied.
        /// </summary>
        public ChargeSperrgrundItem(belnetor.RENROZO.Chargen.ChargeSperrgrundItem item)
            : this()
        {
            CopyValues(item);
        }

        public ParameterBag Bag { get { return _bag; } }

        public int Sperrgrund { get; set; }

        public string Bezeichnung { get; set; }

        /// <summary>
        /// Stored as a plain bool; CopyValues fills it through ConversionHelper.ToBoolean rather
        /// than taking it over directly.
        /// </summary>
        public bool IstGesperrt { get; set; }

        public DateTime? GesperrtDatum { get; set; }

        public string GesperrtBearbeiter { get; set; }

        public DateTime? FreigabeDatum { get; set; }

        public string FreigabeBearbeiter { get; set; }

        public string Massnahme { get; set; }

        public string Kommentar { get; set; }

        public byte[] Timestamp { get; set; }

        public void CopyValues(belnetor.RENROZO.Chargen.ChargeSperrgrundItem item)
        {
            ReflectionHelper.CopyProperties(item, this);
            // Runs after the reflection copy, so the ConversionHelper result replaces whatever
            // value the copy left in IstGesperrt.
            IstGesperrt = ConversionHelper.ToBoolean(item.IstGesperrt);

        }
    }
}
