/*
 * Builds a map from task key to handler type by scanning assemblies, then creates and runs a
 * handler by key. FromFolder loads each .dll and .exe of a folder in file name order and hands it
 * to Add. Add keeps non-abstract classes assignable to TaskHandlerWithDBLoggerBase whose attribute
 * is enabled. Run looks up the type, fills a TaskItem and runs a fresh handler instance on it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace belnetor.GeplanteAufgaben.Extensibility
{
    /// <summary>
    /// The enabled task handlers (classes derived from TaskHandlerWithDBLoggerBase and marked with
    /// TaskHandlerArtibute) found in the assemblies of a folder, by task key.
    /// </summary>
    public class TaskHandlerCatalog
    {
        private readonly Dictionary<string, Type> _handlers = new Dictionary<string, Type>();

        public static TaskHandlerCatalog FromFolder(string folder)
        {
            var catalog = new TaskHandlerCatalog();
            // Sorting fixes the load order, so the same folder always gives the same scan order.
            foreach (var file in Directory.GetFiles(folder, "*.dll").Concat(Directory.GetFiles(folder, "*.exe")).OrderBy(f => f))
            {
                Assembly assembly;
                try
                {
                    assembly = Assembly.LoadFrom(file);
                }
                catch (Exception ex) when (ex is BadImageFormatException || ex is FileLoadException)
                {
                    continue;
                }
                catalog.Add(assembly);
            }
            return catalog;
        }

        public void Add(Assembly assembly)
        {
            Type[] types;
            try
            {
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                // For a partly loadable assembly, the types that did load are still scanned; null
                // entries stand for the ones that failed.
                types = ex.Types.Where(t => t != null).ToArray();
            }

            foreach (var type in types.Where(t => !t.IsAbstract && typeof(TaskHandlerWithDBLoggerBase).IsAssignableFrom(t)))
            {
                var attr = type.GetCustomAttribute<TaskHandlerArtibute>();
                // A missing or disabled attribute leaves the class unregistered, so another
                // handler may use its key.
                if (attr == null || !attr.Enabled)
                    continue;
                // Two enabled handlers with one key throw, which aborts FromFolder without
                // returning a catalog.
                if (_handlers.TryGetValue(attr.Key, out var other))
                    throw new InvalidOperationException($"Task key {attr.Key} is used by {other.FullName} and {type.FullName}.");
                _handlers.Add(attr.Key, type);
            }
        }

        public IEnumerable<TaskHandlerArtibute> Keys =>
            _handlers.Values.Select(t => t.GetCustomAttribute<TaskHandlerArtibute>()).OrderBy(a => a.Key);

        /// <summary>
        /// An unknown key gives null here; Run turns that into a KeyNotFoundException.
        /// </summary>
        public Type this[string key] => _handlers.TryGetValue(key, out var type) ? type : null;

        /// <summary>
        /// Creates the handler for the key and runs the task on the company and its connection;
        /// the task's Bezeichnung is the handler's text.
        /// </summary>
        public TaskItem Run(string key, string parameter, object man, short manId, System.Data.IDbConnection conn,
                            System.Threading.CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            var type = this[key] ?? throw new KeyNotFoundException($"No task handler for key {key}.");
            var task = new TaskItem
            {
                Key = key,
                Bezeichnung = type.GetCustomAttribute<TaskHandlerArtibute>().Text,
                Parameter = parameter,
                Mandant = manId
            };
            // The handler type needs a public parameterless constructor. Each Run creates its own
            // instance, so no handler state carries over between runs.
            var handler = (TaskHandlerWithDBLoggerBase)Activator.CreateInstance(type);
            handler.Run(man, task, conn, token, progress);
            // The TaskItem is returned after the handler's Run has finished with it.
            return task;
        }
    }
}
