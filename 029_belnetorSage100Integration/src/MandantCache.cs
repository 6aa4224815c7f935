/*
 * Keeps one mandant object per connection name and caller-chosen name, and rebuilds an entry whose
 * stored creation date is not today. New mandants come from MandantProviderFactory and are stamped
 * with today's date in their ParameterBag. Removal and replacement go through
 * MandantProvider.DisposeMandant. Get, Reset and Remove run under a single static lock, which
 * serializes these calls across all cache instances.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using belnetor.Shared.Data;

using NLog;

using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration;

public class MandantCache
{
    /// <summary>
    /// Static, so every MandantCache instance shares it. Monitor is reentrant, which lets Reset
    /// call Remove and Get while it already holds the lock.
    /// </summary>
    private static readonly object _locker = new object();

    private static Logger logger = LogManager.GetCurrentClassLogger();

    private readonly ConcurrentDictionary<string, IDisposable> _cache;

    /// <summary>
    /// A connection named "Main" and name "Orders" give the key "Main_Orders".
    /// </summary>
    private string GetCollectionKey(string connectionName, string name) => connectionName + "_" + name;

    public MandantCache() => _cache = new ConcurrentDictionary<string, IDisposable>();

    private IDisposable Add(DataConnection connection)
    {
        IDisposable man = null;
        try
        {
            man = MandantProviderFactory.GetMandantProvider(connection).GetMandant(connection);
        }
        catch (Exception ex)
        {
            man = null;
            logger.Error(ex);
        }

        return man;
    }

    /// <summary>
    /// Returns null when the connection has no Office Line connection or the provider yields
    /// something that is not a Mandant. Provider exceptions are logged and rethrown.
    /// </summary>
    public IDisposable Get(DataConnection connection, string name, bool cache)
    {
        IDisposable result;
        Monitor.Enter(_locker);
        try
        {
            if (!connection.OLConnectionDefined)
            {
                result = null;
                return result;
            }

            string collectionKey = GetCollectionKey(connection.Name, name);
            logger.Info("Mandant requested " + collectionKey);
            if (_cache.TryGetValue(collectionKey, out IDisposable man))
            {
                // Only a Mandant carrying the date stamp is checked for freshness. Other cached
                // entries fall through and are rebuilt.
                if (man is Mandant mand)
                {
                    if (mand.ParameterBag.ExistParameter("belnetorInstantinationDate"))
                    {
                        string instDate = mand.ParameterBag.StringValues["belnetorInstantinationDate"];
                        if (instDate == DateTime.Today.ToString("dd.MM.yyyy"))
                        {
                            result = man;
                            return result;
                        }
                        // A stamp from an earlier day means the entry is stale, so it is removed
                        // and disposed before a new one is created.
                        _cache.TryRemove(collectionKey, out _);
                        DisposeMandant(man);
                    }
                }
            }
            try
            {
                logger.Info("Instantinate Mandant " + collectionKey);
                var newMandant = MandantProviderFactory.GetMandantProvider(connection).GetMandant(connection) as Mandant;
                if (newMandant == null)
                {
                    result = null;
                    return result;
                }
                // The stamp uses a fixed day.month.year pattern, so the comparison in the
                // freshness check matches only when both are written on the same day.
                newMandant.ParameterBag.StringValues["belnetorInstantinationDate"] = DateTime.Today.ToString("dd.MM.yyyy");
                // With cache false the new mandant is returned but not stored, so the caller owns
                // it and must dispose it.
                if (cache)
                    _cache.AddOrUpdate(collectionKey, newMandant, (k, v) => newMandant);
                result = newMandant;
                return result;
            }
            catch (Exception ex)
            {
                logger.Error(ex);
                throw;
            }

        }
        finally
        {
            Monitor.Exit(_locker);
        }
    }

    public List<IDisposable> GetAll() => _cache.Values.ToList();

    /// <summary>
    /// Runs without the lock and reports only whether a key is present, not whether the entry is
    /// still from today.
    /// </summary>
    public bool Contains(DataConnection connection, string name)
    {
        string collectionKey = GetCollectionKey(connection.Name, name);
        return _cache.ContainsKey(collectionKey);
    }

    /// <summary>
    /// Does nothing and returns null for a key that is not cached; otherwise it disposes the entry
    /// and caches a fresh one.
    /// </summary>
    public IDisposable Reset(DataConnection connection, string name)
    {
        Monitor.Enter(_locker);
        try
        {
            var key = GetCollectionKey(connection.Name, name);
            if (!_cache.ContainsKey(key))
                return null;

            Remove(connection, name);
            return Get(connection, name, true);
        }
        finally
        {
            Monitor.Exit(_locker);
        }
    }

    public void Remove(DataConnection connection, string name)
    {
        Monitor.Enter(_locker);
        try
        {
            string collectionKey = GetCollectionKey(connection.Name, name);
            if (_cache.TryRemove(collectionKey, out IDisposable man))
                DisposeMandant(man);
        }
        finally
        {
            Monitor.Exit(_locker);
        }
    }

    public void DisposeMandant(IDisposable man) => MandantProvider.DisposeMandant(man);
}
