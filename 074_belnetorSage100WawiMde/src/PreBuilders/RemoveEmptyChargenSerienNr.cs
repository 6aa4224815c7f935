using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    /// <summary>
    /// Klasse um leere Chargen und CargoIds im Beleg zu entfernen
    /// </summary>
    /// <remarks>
    ///     Bei einer CargoId mit der interne Chargennummer 1 und einer bisher nicht verwendeten Charge,
    ///     wird die interne Chargennummer 2 erzeugt.
    ///     In diesem Fall muss die Charge entfernt werden.
    /// </remarks>
    public class RemoveEmptyChargenSerienNr : IPreBuilder
    {
        /// <summary>
        /// Chargen und CargoIds ohne Chargen- und CargoIdnummern im Beleg enternen
        /// </summary>
        /// <param name="mdeBuilder">Beleg-Builder</param>
        public void Process(MdeBuildBase mdeBuilder)
        {
            // Runs over the flattened lines, so references of nested lines are cleaned as well.
            foreach (var posReferenz in mdeBuilder.VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen))
            {
                // A batch entry stays if it has a batch number or a valid expiry date; an entry
                // with neither is dropped.
                posReferenz.Chargen = posReferenz.Chargen
                    .Where(c => !string.IsNullOrEmpty(c.Charge) || c.Verfallsdatum.GetValueOrDefault().IsValidDateTime())
                    .ToList();
                // Serial entries carry no other data, so an empty serial number alone drops the
                // entry.
                posReferenz.Serien = posReferenz.Serien
                    .Where(s => !string.IsNullOrEmpty(s.Seriennummer))
                    .ToList();
            }
        }
    }
}
