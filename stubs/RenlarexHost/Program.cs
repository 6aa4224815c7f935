// Stand-in for the Renlarex host program: a console that does the host's part for the plug-ins.
//   RenlarexHost [--db file] [--mandant n] [--user name] [--seed file.sql]... [--plugin file.dll]... [--handler Type]... [--config Section\Key=Value]...
//                list | open | garritix <ListId>[+<ListId>...] [name=value]... | macro <Name> [name=value]... | call <Class> <Function> [name=value]... | process <Class> [name=value]...
//                | invoke <Namespace.Type.Method> [.Property=value]... [arg]... [--then …] | sql <statement>
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.ClientActions;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Settings.OfficeLine.ConfigurationService;
using Renlarex.Shared.RealTimeData.Common;
using SqlServerStandIn;

namespace RenlarexHost
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string db = "renlarex.db", user = HostSession.DefaultUser;
            short mandant = 1;
            var seeds = new List<string>();
            var plugins = new List<string>();
            var handlers = new List<string>();
            var rest = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--db": db = args[++i]; break;
                    case "--mandant": mandant = short.Parse(args[++i], CultureInfo.InvariantCulture); break;
                    case "--user": user = args[++i]; break;
                    case "--seed": seeds.Add(args[++i]); break;
                    case "--plugin": plugins.Add(args[++i]); break;
                    case "--handler": handlers.Add(args[++i]); break;
                    case "--config":
                        var kv = args[++i];
                        int eq = kv.IndexOf('='), bs = kv.LastIndexOf('\\', eq < 0 ? kv.Length - 1 : eq);
                        ConfigurationAccess.CurrentUserConfig.SetValue(bs < 0 ? string.Empty : kv.Substring(0, bs), kv.Substring(bs + 1, eq - bs - 1), kv.Substring(eq + 1));
                        break;
                    default: rest.Add(args[i]); break;
                }
            }
            if (rest.Count == 0)
            {
                Console.Error.WriteLine("usage: RenlarexHost [--db file] [--mandant n] [--user name] [--seed file.sql]... [--plugin file.dll]... [--handler Type]... [--config Section\\Key=Value]...");
                Console.Error.WriteLine("       list | open | garritix <ListId>[+<ListId>...] [name=value]... | macro <Name> [name=value]... | call <Class> <Function> [name=value]... | process <Class> [name=value]... | invoke <Namespace.Type.Method> [arg]... | invoke <Namespace.Type(arg,...)> .Method [arg]... | sql <statement>");
                return 2;
            }

            try
            {
                var assemblies = HostSession.LoadPlugins(plugins);
                // --handler <Type>[=<ListId>+…]: only the handlers named are customized, each for the lists given (else for the
                // lists its Entry switches on), for the runner's events and those the engines fire (the host assigns a handler
                // to its list definitions; 018's GARRITIXSonder takes only its batch lists)
                if (handlers.Count > 0)
                {
                    var customized = GarritixDefinitionManager.RegisteredHandlers.Select(h => (Handler: h, Name: handlers.FirstOrDefault(n => n.Split('=')[0] == h.GetType().Name || n.Split('=')[0] == h.GetType().FullName)))
                        .Where(c => c.Name != null).Select(c => (c.Handler, c.Name.Contains("=") ? c.Name.Substring(c.Name.IndexOf('=') + 1).Split('+').Select(GarritixDefinitionManager.ParseListId).ToArray() : null)).ToList();
                    GarritixDefinitionManager.Clear();
                    foreach (var c in customized) GarritixDefinitionManager.Register(c.Handler, c.Item2);
                }
                if (rest[0] == "list")
                {
                    List(assemblies);
                    return 0;
                }

                db = Path.GetFullPath(db);
                if (!File.Exists(db))
                    foreach (var e in HostSession.CreateDatabase(db, mandant, user)) Console.Error.WriteLine("schema: " + e);
                HostSession.Seed(db, seeds);

                var before = Snapshot.Take(db);
                var man = ApplicationEngine.CreateSession(db, ApplicationToken.AddOn, null, new Renlarex.Core.Tools.NamePasswordCredential(user, string.Empty)).CreateMandant(mandant);
                int rc = 0;
                using (man)
                {
                    Console.WriteLine("Mandant " + man.Id + " opened on " + db + " as " + man.Benutzer.Name);
                    var cmdArgs = rest.Skip(1).ToList();
                    switch (rest[0])
                    {
                        case "open": break;
                        case "garritix": rc = FireGarritix(man, cmdArgs); break;
                        case "macro": rc = RunMacro(man, assemblies, cmdArgs); break;
                        case "call": rc = RunCall(man, assemblies, cmdArgs); break;
                        case "process": rc = RunProcess(man, assemblies, cmdArgs); break;
                        case "invoke": rc = Invoke(man, cmdArgs); break;
                        case "sql": rc = Sql(man, string.Join(" ", cmdArgs)); break;
                        default: Console.Error.WriteLine("unknown command " + rest[0]); return 2;
                    }
                    if (man.ApplicationStateInfo.Count > 0) Console.WriteLine("Messages:\n" + man.ApplicationStateInfo.GetDescriptionSummary());
                }
                Snapshot.Take(db).PrintChanges(before);
                return rc;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("error: " + (ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex));
                return 1;
            }
        }

        private static Dictionary<string, string> Pairs(IEnumerable<string> args) =>
            args.Where(a => a.Contains("=")).ToDictionary(a => a.Substring(0, a.IndexOf('=')), a => a.Substring(a.IndexOf('=') + 1), StringComparer.OrdinalIgnoreCase);

        private static void List(List<Assembly> assemblies)
        {
            foreach (var asm in assemblies)
            {
                Console.WriteLine(asm.GetName().Name);
                foreach (var t in HostSession.Types(asm).Where(t => t.IsClass && !t.IsAbstract).OrderBy(t => t.FullName))
                {
                    if (typeof(IGarritixCallback).IsAssignableFrom(t))
                        Console.WriteLine("  GARRITIX handler   " + t.FullName + "  (registered with GarritixDefinitionManager; Entry gets the list ids it switches on: garritix <ListId>)");
                    else if (typeof(MacroProcessBase).IsAssignableFrom(t))
                        Console.WriteLine("  macro              " + MacroName(t) + "  (" + t.FullName + "; macro " + MacroName(t) + ")");
                    else if (typeof(AppLibraryExecuteBase).IsAssignableFrom(t))
                        Console.WriteLine("  AppLibrary call    " + t.FullName + "  (call " + t.Name + " <FunctionName>)");
                    else if (typeof(ClientLibraryExecuteBase).IsAssignableFrom(t))
                        Console.WriteLine("  client library     " + t.FullName + "  (call " + t.Name + " <FunctionName>)");
                    else if (BaseNames(t).Contains("DataServiceBase"))
                        Console.WriteLine("  data service       " + t.FullName + "  (DataServiceBase)");
                    else if (BaseNames(t).Contains("BusinessProcessBase"))
                        Console.WriteLine("  business process   " + t.FullName + "  (BusinessProcessBase)");
                    else if (typeof(Renlarex.Shared.RealTimeData.Core.IReportFollowUpProcess).IsAssignableFrom(t))
                        Console.WriteLine("  report follow-up   " + t.FullName + "  (after a print: process " + t.Name + " variable=value…)");
                }
            }
        }

        private static IEnumerable<string> BaseNames(Type t)
        {
            for (var b = t.BaseType; b != null; b = b.BaseType) yield return b.Name;
        }

        private static string MacroName(Type t)
        {
            try { return ((MacroProcessBase)Activator.CreateInstance(t)).MacroName; }
            catch (Exception) { return t.Name; }
        }

        /// <summary>garritix Id[+Id…] name=value…: the events in turn; document events share one document object, as the
        /// host's events of one document do.</summary>
        private static int FireGarritix(Mandant man, List<string> args)
        {
            Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg = null;
            foreach (var name in args[0].Split('+'))
            {
                var id = GarritixDefinitionManager.ParseListId(name);
                var bag = new ParameterBag();
                foreach (var kv in Pairs(args.Skip(1))) bag.StringValues[kv.Key] = kv.Value;
                // a document event gets its document context; another list id whose context the host builds from the bag
                // (a context type with a static FromBag(Mandant, ParameterBag)) gets that one
                var ctx = id == GarritixDefinitionManager.GarritixListId.vl_AfterOpenMandant || id == GarritixDefinitionManager.GarritixListId.AfterOpenMandant ? new GARRITIXContextAfterOpenMandant(man, id)
                          : DocumentContexts.Create(man, id, Pairs(args.Skip(1)), ref beleg)
                            ?? typeof(GarritixContextEngine).Assembly.GetTypes().Where(t => typeof(GarritixContextEngine).IsAssignableFrom(t))
                                   .Select(t => t.GetMethod("FromBag", BindingFlags.Public | BindingFlags.Static, null, new[] { typeof(Mandant), typeof(ParameterBag) }, null))
                                   .Where(m => m != null).Select(m => (GarritixContextEngine)m.Invoke(null, new object[] { man, bag })).FirstOrDefault(c => c.ListId == id)
                            ?? new GarritixContextEngine(man, id);
                foreach (var kv in Pairs(args.Skip(1))) ctx.Bag.StringValues[kv.Key] = kv.Value;
                var ok = man.ExecuteGARRITIX(id, ctx); // as the host fires it: the context gets the company and the list id
                DocumentContexts.After(id, ctx, ok, beleg);
                Console.WriteLine("GARRITIX " + id + ": " + (ok ? "true" : "false") + (ctx.Cancel ? " (cancel)" : ""));
                // what the handlers left in the context's own objects
                foreach (var p in ctx.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly))
                    if (p.GetValue(ctx) is object v && v.GetType().Namespace?.StartsWith("Renlarex", StringComparison.Ordinal) == true)
                        Console.WriteLine("  " + p.Name + ": " + string.Join(", ", v.GetType().GetProperties().Where(q => q.GetIndexParameters().Length == 0 && (q.PropertyType.IsValueType || q.PropertyType == typeof(string)))
                                                                                      .Select(q => q.Name + "=" + Show(q.GetValue(v)))));
                if (ctx.Errors.Count > 0) Console.WriteLine("Errors:\n" + ctx.Errors.GetDescriptionSummary());
                if (!ok) return 3;
            }
            return 0;
        }

        private static IEnumerable<Type> Find(List<Assembly> assemblies, Type baseType) =>
            assemblies.SelectMany(HostSession.Types).Where(t => t.IsClass && !t.IsAbstract && baseType.IsAssignableFrom(t));

        private static int RunMacro(Mandant man, List<Assembly> assemblies, List<string> args)
        {
            // a macro class of that name first (several classes may report the same macro name)
            var type = Find(assemblies, typeof(MacroProcessBase)).OrderBy(t => string.Equals(t.Name, args[0], StringComparison.OrdinalIgnoreCase) ? 0 : 1).FirstOrDefault(t => string.Equals(MacroName(t), args[0], StringComparison.OrdinalIgnoreCase) || string.Equals(t.Name, args[0], StringComparison.OrdinalIgnoreCase))
                       ?? throw new ArgumentException("no macro " + args[0]);
            var prms = new NamedParameters();
            prms.AddRange(Pairs(args.Skip(1)).Select(kv => Parameter(kv.Key, kv.Value)));
            var result = ((MacroProcessBase)Activator.CreateInstance(type)).Run(man, prms, out var cancel, out var msg);
            Console.WriteLine("macro " + args[0] + (cancel ? " cancelled: " + msg : " done"));
            foreach (var p in result ?? new NamedParameters()) Console.WriteLine("  " + p.Name + " = " + p.Value);
            return cancel ? 3 : 0;
        }

        // a value [a|b|…] is a list parameter (the selected rows): its items are the parameter's ValueList (JSON stays text)
        private static NamedParameter Parameter(string name, string value)
        {
            if (value == null || !value.StartsWith("[") || !value.EndsWith("]") || value.IndexOfAny(new[] { '{', '"' }) >= 0) return new NamedParameter(name, value);
            var items = new NamedParameters();
            items.AddRange(value.Substring(1, value.Length - 2).Split('|').Select(v => new NamedParameter(name, v)));
            return new NamedParameter(name, value.Substring(1, value.Length - 2)) { ValueList = items };
        }

        private static int RunCall(Mandant man, List<Assembly> assemblies, List<string> args)
        {
            var type = assemblies.SelectMany(HostSession.Types).FirstOrDefault(t => !t.IsAbstract && (t.Name == args[0] || t.FullName == args[0])
                                     && (typeof(AppLibraryExecuteBase).IsAssignableFrom(t) || typeof(ClientLibraryExecuteBase).IsAssignableFrom(t)))
                       ?? throw new ArgumentException("no AppLibrary call " + args[0]);
            var function = args.Count > 1 ? args[1] : string.Empty;
            var obj = Activator.CreateInstance(type);
            // name=value after the function name: the macro variables the calling macro hands over
            if (type.GetProperty("MacroTempVars", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)?.GetValue(obj) is IDictionary<string, object> temp)
                foreach (var kv in Pairs(args.Skip(2))) temp[kv.Key] = kv.Value;
            // CustomParam=ID:=86 : the call's own parameter text
            if (obj is AppLibraryExecuteBase al && Pairs(args.Skip(2)).TryGetValue("CustomParam", out var custom)) al.CustomParam = custom;
            var result = obj is AppLibraryExecuteBase a ? a.Run(man, function) : ((ClientLibraryExecuteBase)obj).Run(man, function);
            Console.WriteLine("call " + type.Name + "." + function + " = \"" + result + "\"");
            // the macro variables the call hands back
            if (type.GetProperty("MacroTempVars", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)?.GetValue(obj) is IDictionary<string, object> vars)
                foreach (var kv in vars) Console.WriteLine("  " + kv.Key + " = " + kv.Value);
            return 0;
        }

        /// <summary>Runs a business process (data service) by its class name: name=value are its custom parameters; prints the rows it returns.</summary>
        private static int RunProcess(Mandant man, List<Assembly> assemblies, List<string> args)
        {
            // a report follow-up process: the report engine runs it after a print with the print's variables
            var followUp = assemblies.SelectMany(HostSession.Types).FirstOrDefault(t => !t.IsAbstract && (t.Name == args[0] || t.FullName == args[0])
                                     && typeof(Renlarex.Shared.RealTimeData.Core.IReportFollowUpProcess).IsAssignableFrom(t));
            if (followUp != null)
            {
                var variables = Pairs(args.Skip(1)).ToDictionary(kv => kv.Key, kv => (object)kv.Value);
                var done = ((Renlarex.Shared.RealTimeData.Core.IReportFollowUpProcess)Activator.CreateInstance(followUp))
                    .Execute(new Renlarex.OfficeLine.ControlCenter.Shared.OfficeLineConnectionInfo { Mandant = man }, variables, new Renlarex.Shared.RealTimeData.Core.ReportParameters(), new NamedParameters());
                Console.WriteLine("process " + args[0] + " (report follow-up) = " + done);
                return done ? 0 : 3;
            }
            var type = assemblies.SelectMany(HostSession.Types).FirstOrDefault(t => !t.IsAbstract && (t.Name == args[0] || t.FullName == args[0])
                                     && typeof(Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses.BusinessProcessBase).IsAssignableFrom(t))
                       ?? throw new ArgumentException("no business process " + args[0]);
            // ParentKey1…6=value: the drill-down keys; Service.<name>=value: the service parameters; the others: custom parameters
            var pairs = Pairs(args.Skip(1));
            var prms = new NamedParameters();
            prms.AddRange(pairs.Where(kv => !kv.Key.StartsWith("ParentKey", StringComparison.OrdinalIgnoreCase) && !kv.Key.StartsWith("Service.", StringComparison.OrdinalIgnoreCase)).Select(kv => Parameter(kv.Key, kv.Value)));
            Renlarex.Shared.RealTimeData.Common.DrilldownInformation drilldown = null;
            foreach (var kv in pairs.Where(kv => kv.Key.StartsWith("ParentKey", StringComparison.OrdinalIgnoreCase)))
            {
                drilldown = drilldown ?? new Renlarex.Shared.RealTimeData.Common.DrilldownInformation();
                typeof(Renlarex.Shared.RealTimeData.Common.DrilldownKeys).GetProperty(kv.Key, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase)?
                    .SetValue(drilldown.Keys, new Renlarex.Shared.RealTimeData.Common.DrilldownKey { Value = kv.Value });
            }
            var service = pairs.Where(kv => kv.Key.StartsWith("Service.", StringComparison.OrdinalIgnoreCase)).ToDictionary(kv => kv.Key.Substring(8), kv => kv.Value);
            var result = ((Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses.BusinessProcessBase)Activator.CreateInstance(type)).Run(man, prms, null, drilldown, service);
            Console.WriteLine("process " + args[0] + ": " + result.Count + " row(s)" + (result.ErrorMessage != null ? ", error: " + result.ErrorMessage : ""));
            foreach (var row in result) Console.WriteLine("  " + row);
            return result.Error != null ? 3 : 0;
        }

        /// <summary>Results of the invokes of this run: $1, $2, … in later arguments.</summary>
        private static readonly List<object> Results = new List<object>();

        /// <summary>Calls a public static method (else an instance method on a new object of the type, see InvokeInstance): Mandant,
        /// IDbConnection, IDbTransaction and ApplicationStateInfo parameters get the open company's; the others take the
        /// command-line arguments in order ({Member=value;...}: an object's properties or fields). Several invokes run in one company when
        /// separated by "--then"; an argument $n is the result of the n-th, [$1,$2] a list of results. The target may also be
        /// Namespace.Type.new (a constructor, host parameters filled the same way), $n.Member (an instance method or property
        /// of a result), $n.Member=value (set a property or field) or Namespace.Type(arg,…) .Method [arg]… (InvokeObject). ByRef
        /// parameters are shown after the call.</summary>
        private static int Invoke(Mandant man, List<string> allArgs)
        {
            invokeMandant = man;
            Results.Clear();
            int rc = 0;
            var part = new List<string>();
            foreach (var a in allArgs.Concat(new[] { "--then" }))
            {
                if (a != "--then") { part.Add(a); continue; }
                if (part.Count > 0) rc = part[0].EndsWith(")") && part[0].Contains("(") ? InvokeObject(man, part) : (int)InvokeCore(man, part, false);
                part = new List<string>();
            }
            return rc;
        }

        /// <summary>invoke Namespace.Type(arg,…) .Method [arg]… .Method [arg]…: makes one object (host parameters of the
        /// constructor filled as for a call) and calls its methods one after the other, printing each result.</summary>
        private static int InvokeObject(Mandant man, List<string> args)
        {
            int open = args[0].IndexOf('(');
            var typeName = args[0].Substring(0, open);
            var type = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(typeName, false, true)).FirstOrDefault(t => t != null)
                       ?? throw new ArgumentException("no type " + typeName);
            var inner = args[0].Substring(open + 1, args[0].Length - open - 2);
            var ctorArgs = inner.Length == 0 ? new List<string>() : inner.Split(',').ToList();
            var errors = new ApplicationStateInfo();
            var target = Call(man, type.GetConstructors().Cast<MethodBase>(), ctorArgs, errors, null, out var _)
                         ?? throw new ArgumentException("no constructor of " + typeName + " taking " + ctorArgs.Count + " argument(s)");
            Console.WriteLine("new " + type.Name + "(" + inner + ")");
            var calls = new List<List<string>>();
            foreach (var a in args.Skip(1))
                if (a.StartsWith(".", StringComparison.Ordinal)) calls.Add(new List<string> { a.Substring(1) });
                else if (calls.Count > 0) calls.Last().Add(a);
            foreach (var c in calls)
            {
                var result = Call(man, type.GetMethods(BindingFlags.Public | BindingFlags.Instance).Where(m => m.Name == c[0]), c.Skip(1).ToList(), errors, target, out var found);
                if (!found) throw new ArgumentException("no method " + c[0] + " of " + typeName + " taking " + (c.Count - 1) + " argument(s)");
                Console.WriteLine("." + c[0] + " = " + Show(result));
            }
            if (errors.Count > 0) Console.WriteLine("Errors:\n" + errors.GetDescriptionSummary());
            return 0;
        }

        private static object Call(Mandant man, IEnumerable<MethodBase> candidates, List<string> values, ApplicationStateInfo errors, object target, out bool found)
        {
            foreach (var m in candidates)
            {
                var ps = m.GetParameters();
                var own = ps.Where(p => !IsHostParameter(p.ParameterType)).ToList();
                if (values.Count < own.Count(p => !p.IsOptional) || values.Count > own.Count) continue;
                int next = 0;
                object[] call;
                try
                {
                    call = ps.Select(p => IsHostParameter(p.ParameterType) ? HostValue(man, p.ParameterType, errors)
                                          : next < values.Count ? Convert(values[next++], p.ParameterType) : p.DefaultValue).ToArray();
                }
                catch (Exception e) when (e is FormatException || e is ArgumentException || e is InvalidCastException || e is OverflowException)
                {
                    continue;
                }
                found = true;
                return m is ConstructorInfo ci ? ci.Invoke(call) : m.Invoke(target, call);
            }
            found = false;
            return null;
        }

        private static object InvokeCore(Mandant man, List<string> args, bool nested)
        {
            var target = args[0];
            var values = args.Skip(1).ToList();
            var errors = new ApplicationStateInfo();
            object instance = null;
            Type type;
            string member;
            if (target.StartsWith("$", StringComparison.Ordinal))
            {
                int d = target.IndexOf('.');
                instance = Result(target.Substring(0, d));
                type = instance.GetType();
                member = target.Substring(d + 1);
                int eq = member.IndexOf('=');
                if (eq > 0)
                {
                    var name = member.Substring(0, eq);
                    var pi = type.GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                    var fi = pi == null ? type.GetField(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase) : null;
                    if (pi == null && fi == null) throw new ArgumentException(type.Name + " has no property " + name);
                    var v = Convert(member.Substring(eq + 1), pi?.PropertyType ?? fi.FieldType);
                    if (pi != null) pi.SetValue(instance, v); else fi.SetValue(instance, v);
                    Console.WriteLine(target);
                    return 0;
                }
            }
            else
            {
                int dot = target.LastIndexOf('.');
                var typeName = target.Substring(0, dot);
                type = AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(typeName, false, true)).FirstOrDefault(t => t != null)
                       ?? throw new ArgumentException("no type " + typeName);
                member = target.Substring(dot + 1);
            }
            if (values.Count == 0)
            {
                var flags = BindingFlags.Public | BindingFlags.IgnoreCase | (instance == null ? BindingFlags.Static : BindingFlags.Instance);
                var prop = type.GetProperty(member, flags);
                var field = prop == null ? type.GetField(member, flags) : null;
                if (prop != null && prop.GetIndexParameters().Length == 0 || field != null)
                {
                    var v = prop != null ? prop.GetValue(instance) : field.GetValue(instance);
                    if (nested) return v;
                    Results.Add(v);
                    Console.WriteLine("$" + Results.Count + " " + target + " = " + Show(v));
                    return 0;
                }
            }
            var candidates = member == "new" && instance == null
                ? type.GetConstructors().Cast<MethodBase>()
                : type.GetMethods(instance == null ? BindingFlags.Public | BindingFlags.Static : BindingFlags.Public | BindingFlags.Instance)
                      .Where(m => string.Equals(m.Name, member, StringComparison.OrdinalIgnoreCase)).Cast<MethodBase>();
            // fewer parameters first; of as many, the one whose typed parameters take the arguments
            foreach (var m in candidates.OrderBy(m => m.GetParameters().Length).ThenByDescending(m => Fits(m, values)))
            {
                var ps = m.GetParameters();
                bool hasParams = ps.Length > 0 && ps.Last().IsDefined(typeof(ParamArrayAttribute), false);
                var own = ps.Where(p => !IsHostParameter(p.ParameterType) && !p.IsDefined(typeof(ParamArrayAttribute), false)).ToList();
                int required = own.Count(p => !p.IsOptional);
                if (values.Count < required || (values.Count > own.Count && !hasParams)) continue;
                int next = 0;
                object[] call;
                try
                {
                    call = ps.Select(p => IsHostParameter(p.ParameterType) ? HostValue(man, p.ParameterType, errors)
                                          : p.IsDefined(typeof(ParamArrayAttribute), false) ? values.Skip(next).ToArray()
                                          : next < values.Count ? Convert(values[next++], p.ParameterType) : (p.IsOptional ? p.DefaultValue : null)).ToArray();
                }
                catch (Exception e) when (e is FormatException || e is ArgumentException || e is InvalidCastException || e is OverflowException)
                {
                    continue; // the arguments do not fit this overload: try the next one
                }
                var result = m is ConstructorInfo c ? c.Invoke(call) : m.Invoke(m.IsStatic ? null : instance, call);
                if (nested) return result;
                Results.Add(result);
                Console.WriteLine("$" + Results.Count + " " + target + " = " + Show(result));
                for (int i = 0; i < ps.Length; i++)
                    if (ps[i].ParameterType.IsByRef && !IsHostParameter(ps[i].ParameterType.GetElementType())) Console.WriteLine("  " + ps[i].Name + " = " + Show(call[i]));
                if (errors.Count > 0) Console.WriteLine("Errors:\n" + errors.GetDescriptionSummary());
                return 0;
            }
            // not a static method: an instance method on a new object of the type
            if (instance == null && member != "new" && !nested) return InvokeInstance(man, type, member, values);
            throw new ArgumentException("no method " + target + " taking " + values.Count + " argument(s)");
        }

        /// <summary>Calls a public instance method on a new object of the type, as the host's screens use the engine objects:
        /// made with a constructor taking the Mandant (else the parameterless one), Init(Mandant) called when it has one,
        /// arguments ".Property=value" set before the call, the other arguments given to the method in order ("+ Method arg..."
        /// calls a further method on the same object); then each result, the object's Errors and its public properties are printed.</summary>
        private static int InvokeInstance(Mandant man, Type type, string method, List<string> values)
        {
            var sets = values.Where(v => v.StartsWith(".", StringComparison.Ordinal) && v.Contains("=")).ToList();
            var rest = values.Where(v => !sets.Contains(v)).ToList();
            // "+ Method arg..." calls a further method on the same object afterwards
            var calls = new List<KeyValuePair<string, List<string>>> { new KeyValuePair<string, List<string>>(method, new List<string>()) };
            foreach (var v in rest)
                if (v == "+") calls.Add(new KeyValuePair<string, List<string>>(null, new List<string>()));
                else if (calls.Last().Key == null) calls[calls.Count - 1] = new KeyValuePair<string, List<string>>(v, calls.Last().Value);
                else calls.Last().Value.Add(v);
            var ctor = type.GetConstructor(new[] { typeof(Mandant) });
            // an instance method of the company (Mandant.ExecuteGARRITIX …) runs on the open company
            var obj = type == typeof(Mandant) ? man : ctor != null ? ctor.Invoke(new object[] { man }) : Activator.CreateInstance(type);
            var init = type.GetMethod("Init", new[] { typeof(Mandant) });
            if (init != null && ctor == null) init.Invoke(obj, new object[] { man });
            foreach (var kv in Pairs(sets.Select(v => v.Substring(1))))
            {
                var pi = type.GetProperty(kv.Key, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase) ?? throw new ArgumentException(type.Name + " has no property " + kv.Key);
                pi.SetValue(obj, Convert(kv.Value, pi.PropertyType));
            }
            foreach (var c in calls) CallOn(man, type, obj, c.Key, c.Value);
            Console.WriteLine(type.Name + " {" + string.Join(", ", type.GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.GetIndexParameters().Length == 0 && (p.PropertyType.IsPrimitive || p.PropertyType == typeof(string) || p.PropertyType == typeof(decimal) || p.PropertyType == typeof(DateTime)
                            || typeof(ICollection).IsAssignableFrom(p.PropertyType)))
                .Select(p => { try { var v = p.GetValue(obj); return p.Name + "=" + (v is ICollection c ? "[" + c.Count + " items]" : Show(v)); } catch (Exception e) { return p.Name + "=(" + e.GetType().Name + ")"; } })) + "}");
            return 0;
        }

        private static void CallOn(Mandant man, Type type, object obj, string method, List<string> plain)
        {
            var m = type.GetMethods(BindingFlags.Public | BindingFlags.Instance).Where(x => x.Name.Equals(method, StringComparison.OrdinalIgnoreCase))
                        .FirstOrDefault(x => x.GetParameters().Count(p => !p.IsOptional && !IsHostParameter(p.ParameterType)) <= plain.Count
                                             && x.GetParameters().Count(p => !IsHostParameter(p.ParameterType)) >= plain.Count)
                    ?? throw new ArgumentException("no method " + type.FullName + "." + method + " taking " + plain.Count + " argument(s)");
            var errors = new ApplicationStateInfo();
            int next = 0;
            var call = m.GetParameters().Select(p => IsHostParameter(p.ParameterType) ? HostValue(man, p.ParameterType, errors)
                                                     : next < plain.Count ? Convert(plain[next++], p.ParameterType) : p.DefaultValue).ToArray();
            var result = m.Invoke(obj, call);
            Console.WriteLine(type.FullName + "." + m.Name + " = " + Show(result));
            var own = type.GetProperty("Errors", BindingFlags.Public | BindingFlags.Instance)?.GetValue(obj) as ApplicationStateInfo;
            foreach (var list in new[] { errors, own }.Where(l => l != null && l.Count > 0))
                Console.WriteLine("Errors:\n" + string.Join("\n", list.Select(i => i.Number + " " + i.Severity + ": " + i.Description)));
        }


        private static object Result(string reference) => Results[int.Parse(reference.Substring(1), CultureInfo.InvariantCulture) - 1];

        private static int Fits(MethodBase m, List<string> values)
        {
            var own = m.GetParameters().Where(p => !IsHostParameter(p.ParameterType)).ToList();
            int score = 0;
            for (int i = 0; i < Math.Min(own.Count, values.Count); i++)
            {
                if (own[i].ParameterType == typeof(string)) continue;
                try
                {
                    var v = Convert(values[i], own[i].ParameterType);
                    var pt = own[i].ParameterType.IsByRef ? own[i].ParameterType.GetElementType() : own[i].ParameterType;
                    score += v == null || pt.IsInstanceOfType(v) || !values[i].StartsWith("$", StringComparison.Ordinal) ? 1 : -100;
                }
                catch (Exception) { score--; }
            }
            return score;
        }

        private static Mandant invokeMandant;

        // An argument "=Namespace.Type.Method(a,b)" is the result of that static call (host parameters filled as above).
        private static object InvokeNested(string call)
        {
            int open = call.IndexOf('(');
            var inner = call.Substring(open + 1, call.Length - open - 2);
            var parts = new List<string> { call.Substring(0, open) };
            if (inner.Length > 0) parts.AddRange(inner.Split(','));
            return InvokeCore(invokeMandant, parts, true);
        }

        private static bool IsHostParameter(Type t) => t.IsByRef ? IsHostParameter(t.GetElementType()) : t == typeof(Mandant) || t == typeof(IDbConnection) || t == typeof(IDbTransaction) || t == typeof(ApplicationStateInfo)
                                                       || t == typeof(Benutzer) || t == typeof(GenericDevice);

        private static object HostValue(Mandant man, Type t, ApplicationStateInfo errors)
        {
            if (t.IsByRef) t = t.GetElementType(); // ByRef parameters (Visual Basic)
            if (t == typeof(Mandant)) return man;
            if (t == typeof(IDbConnection)) return man.MainDevice.ConnectionAdoNet.RealConnection;
            if (t == typeof(IDbTransaction)) return man.MainDevice.ConnectionAdoNet.RealTransaction;
            if (t == typeof(ApplicationStateInfo)) return errors;
            if (t == typeof(Benutzer)) return man.Benutzer;
            if (t == typeof(GenericDevice)) return man.MainDevice;
            return null;
        }

        private static object Convert(string s, Type t)
        {
            if (t.IsByRef) t = t.GetElementType();
            if (s.StartsWith("$", StringComparison.Ordinal) && s.Length > 1 && char.IsDigit(s[1])) return Result(s);
            if (s.StartsWith("[", StringComparison.Ordinal) && s.EndsWith("]", StringComparison.Ordinal) && t != typeof(string))
            {
                // a list of results: [$1,$2]
                var results = (IList)Activator.CreateInstance(t);
                foreach (var r in s.Substring(1, s.Length - 2).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)) results.Add(Result(r.Trim()));
                return results;
            }
            if (t == typeof(string)) return s;
            if (s.StartsWith("=") && s.EndsWith(")")) return InvokeNested(s.Substring(1));
            if (t == typeof(Renlarex.OfficeLine.Wawi.BelegEngine.Beleg))
            {
                // a document of the company: VK:<BelID> or EK:<BelID>
                var b = new Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(invokeMandant, s.StartsWith("EK", StringComparison.OrdinalIgnoreCase) ? Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Einkauf : Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf);
                if (!b.Load(int.Parse(s.Substring(s.IndexOf(':') + 1), CultureInfo.InvariantCulture))) throw new ArgumentException("document " + s + " not found");
                return b;
            }
            var element = t.IsArray ? t.GetElementType() : t.IsGenericType && typeof(IEnumerable).IsAssignableFrom(t) ? t.GetGenericArguments()[0]
                          : typeof(IList).IsAssignableFrom(t) && t.BaseType?.IsGenericType == true && t != typeof(NamedParameters) ? t.BaseType.GetGenericArguments()[0] : null;
            if (element != null && s != "null")
            {
                // a list: a,b,c (array, List<T>, HashSet<T>)
                var items = s.Length == 0 ? new string[0] : s.Split(',');
                var list = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(element));
                foreach (var item in items) list.Add(Convert(item, element));
                if (t.IsArray) { var a = Array.CreateInstance(element, list.Count); list.CopyTo(a, 0); return a; }
                if (t.IsAssignableFrom(list.GetType())) return list;
                // a collection class of its own (LagerPositionCollection : List<LagerPosition>): {…},{…}
                if (!t.IsGenericType && typeof(IList).IsAssignableFrom(t)) { var c = (IList)Activator.CreateInstance(t); foreach (var item in list) c.Add(item); return c; }
                return Activator.CreateInstance(t, list);
            }
            if ((s.Length == 0 || s == "null") && (!t.IsValueType || Nullable.GetUnderlyingType(t) != null)) return null;
            if (t.IsEnum) return Enum.Parse(t, s, true);
            if (t == typeof(DateTime)) return DateTime.Parse(s, CultureInfo.InvariantCulture);
            if (t == typeof(NamedParameters) && s.StartsWith("{") && s.EndsWith("}"))
            {
                // named parameters: {Name=value;Name=value}
                var prms = new NamedParameters();
                prms.AddRange(Pairs(s.Substring(1, s.Length - 2).Split(';')).Select(kv => new NamedParameter(kv.Key, kv.Value)));
                return prms;
            }
            if (s.StartsWith("{") && s.EndsWith("}"))
            {
                // an object: {Property=value;Property=value} (public properties or fields)
                var obj = Activator.CreateInstance(t);
                foreach (var kv in Pairs(s.Substring(1, s.Length - 2).Split(';')))
                {
                    var pi = t.GetProperty(kv.Key, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                    var fi = pi == null ? t.GetField(kv.Key, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase) : null;
                    if (pi == null && fi == null) throw new ArgumentException(t.Name + " has no property " + kv.Key);
                    if (pi != null) pi.SetValue(obj, Convert(kv.Value, pi.PropertyType));
                    else fi.SetValue(obj, Convert(kv.Value, fi.FieldType));
                }
                return obj;
            }
            return System.Convert.ChangeType(s, Nullable.GetUnderlyingType(t) ?? t, CultureInfo.InvariantCulture);
        }

        private static string Show(object o)
        {
            if (o == null) return "null";
            if (o is Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg) return DocumentContexts.Describe(beleg);
            if (o is string s) return "\"" + s + "\"";
            if (o is DateTime d) return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            if (o is IEnumerable e) return "[" + string.Join(", ", e.Cast<object>().Select(Show)) + "]";
            if (o.GetType().IsClass && (o.GetType().Namespace?.StartsWith("belnetor", StringComparison.Ordinal) == true || o is Renlarex.OfficeLine.Data.Entities.EntityItem))
                return o.GetType().Name + " {" + string.Join(", ", o.GetType().GetProperties().Where(p => p.GetIndexParameters().Length == 0 && (p.PropertyType.IsValueType || p.PropertyType == typeof(string)))
                                                                 .Select(p => { try { return p.Name + "=" + Show(p.GetValue(o)); } catch (Exception e) { return p.Name + "=(" + (e.InnerException ?? e).GetType().Name + ")"; } })
                                                                 .Concat(o.GetType().GetFields().Where(f => f.FieldType.IsValueType || typeof(IEnumerable).IsAssignableFrom(f.FieldType))
                                                                 .Select(f => f.Name + "=" + Show(f.GetValue(o))))) + "}";
            return System.Convert.ToString(o, CultureInfo.InvariantCulture);
        }

        private static int Sql(Mandant man, string sql)
        {
            using (var cmd = man.MainDevice.ConnectionAdoNet.RealConnection.CreateCommand())
            {
                cmd.CommandText = sql;
                using (var r = cmd.ExecuteReader())
                {
                    if (r.FieldCount > 0) Console.WriteLine(string.Join(" | ", Enumerable.Range(0, r.FieldCount).Select(r.GetName)));
                    while (r.Read())
                        Console.WriteLine(string.Join(" | ", Enumerable.Range(0, r.FieldCount).Select(i => Show(r.IsDBNull(i) ? null : r.GetValue(i)))));
                }
            }
            return 0;
        }
    }

    /// <summary>The rows of every table, to show what a run wrote.</summary>
    internal sealed class Snapshot
    {
        private readonly Dictionary<string, List<string>> _rows = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);

        public static Snapshot Take(string db)
        {
            var s = new Snapshot();
            using (var conn = new TSqlConnection("Data Source=" + db))
            {
                conn.Open();
                var tables = new List<string>();
                using (var cmd = conn.Inner.CreateCommand())
                {
                    cmd.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\\_\\_%' ESCAPE '\\' ORDER BY name";
                    using (var r = cmd.ExecuteReader()) while (r.Read()) tables.Add(r.GetString(0));
                }
                foreach (var t in tables)
                {
                    var rows = new List<string>();
                    using (var cmd = conn.Inner.CreateCommand())
                    {
                        cmd.CommandText = "SELECT * FROM [" + t + "] LIMIT 20000";
                        using (var r = cmd.ExecuteReader())
                            while (r.Read())
                                rows.Add(string.Join(", ", Enumerable.Range(0, r.FieldCount).Where(i => !r.IsDBNull(i)).Select(i => r.GetName(i) + "=" + Value(r.GetValue(i)))));
                    }
                    s._rows[t] = rows;
                }
            }
            return s;
        }

        private static string Value(object v) => v is byte[] b ? "0x" + BitConverter.ToString(b).Replace("-", "") : System.Convert.ToString(v, CultureInfo.InvariantCulture);

        public void PrintChanges(Snapshot before)
        {
            var lines = new List<string>();
            foreach (var kv in _rows)
            {
                before._rows.TryGetValue(kv.Key, out var old);
                old = old ?? new List<string>();
                // the connection counter the host draws on every company opening is left out
                bool Shown(string r) => !(kv.Key == "USysTan" && r.StartsWith("Name=USysConnectionId,", StringComparison.Ordinal));
                foreach (var r in old.Except(kv.Value).Where(Shown)) lines.Add("  - " + kv.Key + ": " + r);
                foreach (var r in kv.Value.Except(old).Where(Shown)) lines.Add("  + " + kv.Key + ": " + r);
            }
            Console.WriteLine(lines.Count == 0 ? "Rows written: none" : "Rows written:\n" + string.Join("\n", lines));
        }
    }
}
