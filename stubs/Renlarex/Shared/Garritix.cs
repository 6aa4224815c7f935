// Stand-in for the Renlarex host: GARRITIX customizing events — the callback interface, the context and the
// host's dispatch of a list id to the registered handlers set up for it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;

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
        // the lists each handler is set up for (null: every list): given at registration (the runner's --handler Type=List),
        // else the list ids its Entry switches on
        private static readonly Dictionary<IGarritixCallback, HashSet<int>> Lists = new Dictionary<IGarritixCallback, HashSet<int>>();

        public static IReadOnlyList<IGarritixCallback> RegisteredHandlers => Handlers;

        public static void Register(IGarritixCallback handler) => Register(handler, null);

        public static void Register(IGarritixCallback handler, IEnumerable<GarritixListId> lists)
        {
            lock (Handlers) { Handlers.Add(handler); Lists[handler] = lists != null ? new HashSet<int>(lists.Select(l => (int)l)) : DeclaredLists(handler.GetType()); }
        }

        public static void Clear()
        {
            lock (Handlers) { Handlers.Clear(); Lists.Clear(); }
        }

        /// <summary>Calls the registered handlers set up for the context's list; false as soon as one of them refuses. An
        /// add-on's own list (fired by name) goes to every handler.</summary>
        public static bool Fire(IGarritixContext context)
        {
            IGarritixCallback[] handlers;
            lock (Handlers) handlers = Handlers.Where(h => Lists[h] == null || context.Listname != context.ListId.ToString() || Lists[h].Contains((int)context.ListId)).ToArray();
            foreach (var h in handlers)
                if (!h.Entry(context)) return false;
            return true;
        }

        public static GarritixListId ParseListId(string name) => (GarritixListId)Enum.Parse(typeof(GarritixListId), name, true);

        private static readonly Dictionary<short, OpCode> OpCodesByValue = typeof(OpCodes).GetFields(BindingFlags.Public | BindingFlags.Static)
            .Select(f => (OpCode)f.GetValue(null)).GroupBy(o => o.Value).ToDictionary(g => g.Key, g => g.First());

        /// <summary>The list ids a handler's Entry (and the methods of its class it hands the context on to) compares
        /// context.ListId with: the numbers of its case labels. Null (every list) when it does not read ListId or reads
        /// Listname.</summary>
        private static HashSet<int> DeclaredLists(Type type)
        {
            var entry = type.GetInterfaceMap(typeof(IGarritixCallback)).TargetMethods[0];
            var lists = new HashSet<int>();
            bool readsListId = false, readsListname = false;
            var seen = new HashSet<MethodBase>();
            var todo = new Stack<MethodBase>(new[] { (MethodBase)entry });
            while (todo.Count > 0)
            {
                var m = todo.Pop();
                var il = m.GetMethodBody()?.GetILAsByteArray();
                if (!seen.Add(m) || il == null) continue;
                int? last = null, before = null;
                for (int i = 0; i < il.Length;)
                {
                    var op = il[i] == 0xFE ? OpCodesByValue[(short)(0xFE00 | il[i + 1])] : OpCodesByValue[il[i]];
                    i += op.Size;
                    int? constant = op.Name.StartsWith("ldc.i4.") && op.OperandType == OperandType.InlineNone ? (op.Name == "ldc.i4.m1" ? -1 : op.Name[7] - '0')
                                    : op.OperandType == OperandType.ShortInlineI && op.Name == "ldc.i4.s" ? (sbyte)il[i]
                                    : op.OperandType == OperandType.InlineI ? BitConverter.ToInt32(il, i) : (int?)null;
                    if (constant != null) lists.Add(constant.Value);
                    if (op == OpCodes.Switch)
                    {
                        // a case table: value = (the number subtracted before it) + index, for the entries not going to
                        // the default (the instruction after the table or the branch found there)
                        int n = BitConverter.ToInt32(il, i), next = i + 4 + 4 * n;
                        int deflt = next < il.Length && il[next] == 0x38 ? next + 5 + BitConverter.ToInt32(il, next + 1)
                                    : next < il.Length && il[next] == 0x2B ? next + 2 + (sbyte)il[next + 1] : next;
                        for (int k = 0; k < n; k++)
                        {
                            int target = next + BitConverter.ToInt32(il, i + 4 + 4 * k);
                            if (target != next && target != deflt) lists.Add((before ?? 0) + k);
                        }
                        i = next;
                        last = before = null;
                        continue;
                    }
                    before = op == OpCodes.Sub ? last : null;
                    last = constant;
                    if (op.OperandType == OperandType.InlineMethod)
                    {
                        MethodBase callee = null;
                        try { callee = m.Module.ResolveMethod(BitConverter.ToInt32(il, i), m.DeclaringType?.GetGenericArguments(), null); } catch (Exception) { }
                        if (callee?.Name == "get_ListId") readsListId = true;
                        if (callee?.Name == "get_Listname") readsListname = true;
                        if (callee != null && callee.DeclaringType == type && callee.GetParameters().Any(p => p.ParameterType == typeof(IGarritixContext))) todo.Push(callee);
                    }
                    i += op.OperandType == OperandType.InlineNone ? 0 : op.OperandType == OperandType.ShortInlineBrTarget || op.OperandType == OperandType.ShortInlineI || op.OperandType == OperandType.ShortInlineVar ? 1
                         : op.OperandType == OperandType.InlineVar ? 2 : op.OperandType == OperandType.InlineI8 || op.OperandType == OperandType.InlineR ? 8 : 4;
                }
            }
            return readsListId && !readsListname ? lists : null;
        }
    }
}
