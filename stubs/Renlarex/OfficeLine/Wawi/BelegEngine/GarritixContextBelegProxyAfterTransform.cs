// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegProxyAfterTransform).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    // 184 and 067 both handle BelegAfterTransform, casting to this context and to GarritixContextBelegTransform
    public class GarritixContextBelegProxyAfterTransform : GarritixContextBelegTransform
    {
        public GarritixContextBelegProxyAfterTransform(Beleg zielbeleg, int quellbelegHandle, Beleg quellbeleg)
            : base(zielbeleg.Mandant, zielbeleg.Erfassungsart == Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.VK ? GarritixDefinitionManager.GarritixListId.BelegProxy_PostTransformVK : GarritixDefinitionManager.GarritixListId.BelegProxy_PostTransformEK, zielbeleg, quellbelegHandle)
        {
            Quellbeleg = quellbeleg;
        }

        /// <summary>The context as the host fires it under another list (BelegAfterTransform, BelegVorsystemAfterTransform: 184, 067).</summary>
        public GarritixContextBelegProxyAfterTransform(GarritixDefinitionManager.GarritixListId listId, Beleg zielbeleg, int quellbelegHandle, Beleg quellbeleg)
            : base(zielbeleg.Mandant, listId, zielbeleg, quellbelegHandle)
        {
            Quellbeleg = quellbeleg;
        }

        /// <summary>The document the target was made from (the source document).</summary>
        public Beleg UrsprungBeleg => Quellbeleg;
        public int UrsprungBelegHandle => QuellbelegHandle;
        public Beleg Quellbeleg { get; }
    }
}
