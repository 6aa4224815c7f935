// Stand-in for the belnetor app server, the host program that the first commit does not hold. Its plug-ins implement
// belnetor.App.Server.Extensions.IBootstrapper (091, the label server extension): the server loads the plug-in DLLs,
// makes each non-abstract IBootstrapper, calls Build on one Autofac ContainerBuilder and builds the container; the
// plug-ins then run on their own (091: 158's serial-port listeners). The server's named database connections are
// those of ConnectionsManager (global settings file beside this program, connections in that database):
// --connection Name=file.db [--mandant n] stores one, as the server's connection settings would.
// Usage: AppServer [--connection Name=file.db] [--mandant n] [--user u] [--seconds n] plugin.dll...
// It runs until Enter (or SIGTERM), or for n seconds.
// Under Mono it also raises SerialPort.DataReceived of the registered components' ports, which the .NET Framework
// raises from each port's event thread and Mono 6.8 never does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Reflection;
using System.Threading;
using Autofac;
using Autofac.Core;
using belnetor.Shared.Data;

namespace AppServer
{
    public static class Program
    {
        public const string BootstrapperInterface = "belnetor.App.Server.Extensions.IBootstrapper";

        public static int Main(string[] args)
        {
            string connection = null, user = "sa";
            short mandant = 1;
            int seconds = -1;
            var plugins = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--connection": connection = args[++i]; break;
                    case "--mandant": mandant = short.Parse(args[++i]); break;
                    case "--user": user = args[++i]; break;
                    case "--seconds": seconds = int.Parse(args[++i]); break;
                    default: plugins.Add(args[i]); break;
                }
            }
            if (connection != null) AddConnection(connection, mandant, user);
            // the plug-ins open their companies through the ERP's engine, which opens every company with the base add-on
            // 029: its handler (vl_AfterOpenMandant) makes Dapper write the ERP's booleans (-1/0)
            Bootstrap.BoostrapDapper();

            var builder = new ContainerBuilder();
            foreach (var bootstrapper in Bootstrappers(plugins))
            {
                Console.WriteLine("Build " + bootstrapper.GetType().FullName);
                bootstrapper.GetType().GetInterface(BootstrapperInterface).GetMethod("Build").Invoke(bootstrapper, new object[] { builder });
            }
            using (var container = builder.Build())
            {
                if (Type.GetType("Mono.Runtime") != null) RaiseDataReceived(container);
                Console.WriteLine("App server running" + (seconds >= 0 ? " for " + seconds + " s" : ", Enter stops it"));
                if (seconds >= 0) Thread.Sleep(seconds * 1000); else Console.ReadLine();
            }
            return 0;
        }

        /// <summary>One new instance of each non-abstract IBootstrapper class in the plug-in DLLs.</summary>
        public static IEnumerable<object> Bootstrappers(IEnumerable<string> plugins)
        {
            foreach (var plugin in plugins)
                foreach (var type in Assembly.LoadFrom(Path.GetFullPath(plugin)).GetTypes())
                    if (type.IsClass && !type.IsAbstract && type.GetInterface(BootstrapperInterface) != null)
                        yield return Activator.CreateInstance(type);
        }

        /// <summary>A background thread raises DataReceived (SerialData.Chars) of each open port holding received bytes.</summary>
        public static void RaiseDataReceived(IContainer container)
        {
            var ports = container.ComponentRegistry.Registrations.SelectMany(r => r.Services).OfType<TypedService>()
                .Where(s => s.ServiceType.Assembly != typeof(IContainer).Assembly).SelectMany(s => Ports(container.Resolve(s.ServiceType), 3)).Distinct().ToList();
            Console.WriteLine("DataReceived raised for: " + string.Join(", ", ports.Select(p => p.PortName)));
            var onDataReceived = typeof(SerialPort).GetMethod("OnDataReceived", BindingFlags.NonPublic | BindingFlags.Instance, null, new[] { typeof(SerialDataReceivedEventArgs) }, null);
            var chars = Activator.CreateInstance(typeof(SerialDataReceivedEventArgs), BindingFlags.NonPublic | BindingFlags.Instance, null, new object[] { SerialData.Chars }, null);
            new Thread(() =>
            {
                while (true)
                {
                    foreach (var port in ports)
                        try { if (port.IsOpen && port.BytesToRead > 0) onDataReceived.Invoke(port, new[] { chars }); }
                        catch (Exception ex) { Console.WriteLine("DataReceived " + port.PortName + ": " + (ex.InnerException ?? ex).Message); }
                    Thread.Sleep(50);
                }
            }) { IsBackground = true }.Start();
        }

        private static IEnumerable<SerialPort> Ports(object o, int depth)
        {
            if (o is SerialPort port) return new[] { port };
            if (o == null || depth == 0 || o is string || o is Delegate || o.GetType().IsValueType) return Enumerable.Empty<SerialPort>();
            var children = o is IDictionary d ? d.Values.Cast<object>() : o is IEnumerable e ? e.Cast<object>()
                : o.GetType().GetProperties().Where(p => p.GetIndexParameters().Length == 0 && !p.PropertyType.IsValueType).Select(p => p.GetValue(o));
            return children.SelectMany(c => Ports(c, depth - 1));
        }

        /// <summary>Global connection and named connection "Name" on the company database file (as the server's settings hold them).</summary>
        public static void AddConnection(string spec, short mandant, string user)
        {
            var name = spec.Substring(0, spec.IndexOf('='));
            var file = Path.GetFullPath(spec.Substring(name.Length + 1));
            GlobalDataConnectionProvider.Save(new DataConnection { Database = file });   // settings of an earlier run point elsewhere
            ConnectionsManager.Instance.AttachGlobalConnection(new DataConnection { Database = file });
            ConnectionsManager.Instance.DeleteConnection(name);
            ConnectionsManager.Instance.AddConnection(new DataConnection { Name = name, Database = file, ManId = mandant, OLDatabase = file, OLUser = user, OLPassword = "" });
        }
    }
}
