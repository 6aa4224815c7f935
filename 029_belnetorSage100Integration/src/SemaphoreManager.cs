/*
 * Tracks semaphores acquired through a mandant's multi-user service under "name:atom" keys.
 * Disposing the manager releases every one still held. The dictionary has no locking, so one
 * instance is meant for one thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration;

public class SemaphoreManager : IDisposable
{
    private readonly Dictionary<string, Semaphore> _semaphors = new Dictionary<string, Semaphore>();

    private static string GetKey(string name, string atom) => name + ":" + atom;

    /// <summary>
    /// Takes a copy of the keys first because DisposeSemaphore removes entries from the dictionary
    /// while the loop runs.
    /// </summary>
    public void Dispose()
    {
        var keys = _semaphors.Keys.ToList();
        foreach (var key in keys)
            DisposeSemaphore(key);

        _semaphors.Clear();
    }

    /// <summary>
    /// Blank keys are ignored, but an unknown key throws KeyNotFoundException.
    /// </summary>
    public void DisposeSemaphore(string key)
    {
        if (string.IsNullOrWhiteSpace(key))
            return;

        if (!_semaphors.ContainsKey(key))
            throw new KeyNotFoundException("No Semaphore with Key '" + key + "' found!");

        var sema = _semaphors[key];
        sema?.Dispose();

        _semaphors.Remove(key);
        sema = null;
    }

    /// <summary>
    /// Asking again for the same name and atom returns the existing key without a second acquire.
    /// The returned key is what DisposeSemaphore expects.
    /// </summary>
    public string AquireSemaphore(Mandant man, string semaName, string atom, SemaphoreLockMode lockMode = SemaphoreLockMode.Lock)
    {
        Semaphore semaphore = null;
        try
        {
            var key = GetKey(semaName, atom);
            if (_semaphors.ContainsKey(key))
                return key;

            // The mandant must be a MandantBase, or the cast throws and nothing is stored.
            semaphore = ((MandantBase)man).MultiUserServiceMain.AquireSemaphore(semaName, atom, lockMode);
            // A failed acquire throws SemaphoreException naming the lock holder. The catch below
            // disposes the failed semaphore before rethrowing.
            if (semaphore.Failed)
                throw new SemaphoreException(semaName, atom, semaphore.LockUser);

            _semaphors.Add(key, semaphore);

            return key;

        }
        catch (Exception)
        {
            semaphore?.Dispose();
            semaphore = null;
            throw;
        }
    }
}
