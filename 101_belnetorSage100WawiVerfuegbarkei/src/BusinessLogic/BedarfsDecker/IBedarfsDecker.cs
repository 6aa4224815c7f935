/*
 * Declares a demand coverer contract: it exposes its BedarfsdeckerModus and offers Prepare and
 * Execute steps on a document position.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker
{
    public interface IBedarfsDecker
    {
        // mode of the bedarfsdecker
        Enums.BedarfsdeckerModus BedarfsdeckerModus { get; }

        void Prepare(Mandant man, BelegPosition belPos);

        void Execute(Mandant man, BelegPosition belPos);

        /// <summary>
        /// The return type is object, so callers must cast the result to a concrete type.
        /// </summary>
        object GetBedarfsdeckerInstance(BelegPosition belPos);
    }
}
