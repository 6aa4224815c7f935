using belnetor.Mde;
using belnetor.Mde.Belegfreigabe;
using Renlarex.OfficeLine.Engine;
using System;

namespace belnetor.Sage100.Wawi.Mde.GARRITIX
{
    /// <summary>
    /// Represents the context of the garritix callback for the Belegfreigabe behaviour configuration of a MDE-Belegart
    /// </summary>
    public class GarritixContextMdeBelegfreigabeBehaviourConfiguration : GarritixContextEngine
    {
        /// <summary>
        /// MDE-Belegart
        /// </summary>
        public MdeBelegart MdeBelegart { get; }

        /// <summary>
        /// Context Konfiguration des Belegfreigabe Behaviour 
        /// </summary>
        public BelegfreigabeBehaviourConfiguration BehaviourConfiguration { get; }

        /// <summary>
        /// Initialisiert eine neue Instanz der <see cref="GarritixContextMdeBelegfreigabeBehaviourConfiguration"/> mit den angegebenen Parametern.
        /// </summary>
        public GarritixContextMdeBelegfreigabeBehaviourConfiguration(BelegfreigabeBehaviourConfiguration behaviourConfiguration, MdeBelegart mdeBelegart)
        {
            // Both arguments are required, so an instance never holds null; the ParamName reported
            // is the type name rather than the parameter name.
            if (behaviourConfiguration == null) throw new ArgumentNullException(nameof(BelegfreigabeBehaviourConfiguration));
            if (mdeBelegart == null) throw new ArgumentNullException(nameof(MdeBelegart));

            BehaviourConfiguration = behaviourConfiguration;
            MdeBelegart = mdeBelegart;
        }
    }
}
