// Stand-in for the Renlarex host: GARRITIX customizing events — the callback interface, the context and the
// host's dispatch of a list id to every registered handler.
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Shared.Customizing
{
    public interface IGarritixContext
    {
        GarritixDefinitionManager.GarritixListId ListId { get; }
        string Listname { get; }
    }

    public interface IGarritixCallback
    {
        bool Entry(IGarritixContext context);
    }

    public partial class GarritixDefinitionManager
    {
        private static readonly List<IGarritixCallback> Handlers = new List<IGarritixCallback>();

        public static IReadOnlyList<IGarritixCallback> RegisteredHandlers => Handlers;

        public static void Register(IGarritixCallback handler)
        {
            lock (Handlers) Handlers.Add(handler);
        }

        public static void Clear()
        {
            lock (Handlers) Handlers.Clear();
        }

        /// <summary>Calls every registered handler with the context; false as soon as one of them refuses.</summary>
        public static bool Fire(IGarritixContext context)
        {
            IGarritixCallback[] handlers;
            lock (Handlers) handlers = Handlers.ToArray();
            foreach (var h in handlers)
                if (!h.Entry(context)) return false;
            return true;
        }

        public static GarritixListId ParseListId(string name) => (GarritixListId)Enum.Parse(typeof(GarritixListId), name, true);
    }
}
