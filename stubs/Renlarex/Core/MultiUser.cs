// Stand-in for the Renlarex host: multi-user service with named semaphores (Renlarex.Core.MultiUser).
// A semaphore held by one connection excludes every other connection of the process on the same database.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Renlarex.Core.MultiUser
{
    public enum SemaphoreLockMode
    {
        Lock = 0,
        Exclusive = 1,
        Shared = 2,
        Wait = 3,
        NoWait = 4,
        // the name the MDE release (015) uses
        DontWait = NoWait,
        UseIt = 5,
        NonBlocking = NoWait,
        Write = Exclusive,
        LockWait = Wait,
        SingleUserAccess = Exclusive,
        /// <summary>Exclusive; a second holder fails at once.</summary>
        ExclusiveWithoutWait = 6,
        WriteExclusive = Exclusive,
        // the name the MDE release (075) uses for a document lock while writing
        OnWrite = Exclusive,
        // the name the MDE jobs (076) use: take the lock only when free, else fail at once
        TestExclusif = ExclusiveWithoutWait,
        // names of the MDE release (015): the document lock that fails at once, the lock of a log job being archived
        ExclusiveNoWait = ExclusiveWithoutWait,
        LOCK_MODE_ARCHIVE = Exclusive,
        // the name the batch XML jobs (051) use
        Standard = Lock,
        // the name of the pallet jobs (151, LockSemaphore's default): a lock held until it is released
        longterm = Lock,
        // the name of the applicator import (151): exclusive for the run
        SharedExclusiveTransaction = Exclusive
    }

    public class Semaphore : IDisposable
    {
        private readonly MultiUserServiceMain _owner;
        internal Semaphore(MultiUserServiceMain owner, string name, string atom, SemaphoreLockMode mode, bool failed, string lockUser)
        {
            _owner = owner;
            Name = name;
            Atom = atom;
            LockMode = mode;
            Failed = failed;
            LockUser = lockUser;
        }

        public string Name { get; }
        public string Atom { get; }
        public SemaphoreLockMode LockMode { get; }
        /// <summary>True when another connection holds the semaphore; LockUser names it.</summary>
        public bool Failed { get; internal set; }
        public string LockUser { get; }
        /// <summary>Who holds the semaphore, as a message for the user.</summary>
        public string LockDescription => Failed ? Name + " " + Atom + " wird von " + LockUser + " bearbeitet." : string.Empty;
        public bool Disposed { get; private set; }
        internal int _ownerId;
        internal string LockUserName;

        /// <summary>Tries again to take a semaphore that failed (173 asks the user to retry); Failed tells the outcome.</summary>
        public void Retry() { if (Failed) _owner.Retry(this); }

        /// <summary>Gives the semaphore back (as Dispose).</summary>
        public void Release() => Dispose();

        public void Dispose()
        {
            if (Disposed) return;
            Disposed = true;
            if (!Failed) _owner.Release(this);
        }
    }

    public class MultiUserServiceMain : ISemaphoreService
    {
        private static readonly object Lock = new object();
        private static readonly Dictionary<string, List<Semaphore>> Held = new Dictionary<string, List<Semaphore>>(StringComparer.OrdinalIgnoreCase);
        private readonly string _database;

        public MultiUserServiceMain(string database, int connectionId, string userName)
        {
            _database = database;
            ConnectionId = connectionId;
            UserName = userName;
            Parameters = new MultiUserParameters();
        }

        public int ConnectionId { get; }
        public string UserName { get; }
        public MultiUserParameters Parameters { get; }

        /// <summary>The parameters of the service; ServerName is the machine the service runs on (015, 121).</summary>
        public class MultiUserParameters : Dictionary<string, object>
        {
            public string ServerName => Environment.MachineName;
        }

        public Semaphore AquireSemaphore(string name, SemaphoreLockMode mode) => AquireSemaphore(name, string.Empty, mode);

        public Semaphore AquireSemaphore(string name, string atom, SemaphoreLockMode mode = SemaphoreLockMode.Lock)
        {
            var key = _database + "|" + name + "|" + atom;
            lock (Lock)
            {
                if (!Held.TryGetValue(key, out var holders)) Held[key] = holders = new List<Semaphore>();
                var other = holders.FirstOrDefault(h => h._ownerId != ConnectionId && (mode != SemaphoreLockMode.Shared || h.LockMode != SemaphoreLockMode.Shared));
                if (other != null)
                    return new Semaphore(this, name, atom, mode, true, other.LockUserName);
                var s = new Semaphore(this, name, atom, mode, false, null) { _ownerId = ConnectionId, LockUserName = UserName };
                holders.Add(s);
                return s;
            }
        }

        internal void Retry(Semaphore s)
        {
            var again = AquireSemaphore(s.Name, s.Atom, s.LockMode);
            if (again.Failed) return;
            lock (Lock) Held[_database + "|" + s.Name + "|" + s.Atom].Remove(again);
            s.Failed = false;
            s._ownerId = ConnectionId;
            s.LockUserName = UserName;
            lock (Lock) Held[_database + "|" + s.Name + "|" + s.Atom].Add(s);
        }

        internal void Release(Semaphore s)
        {
            var key = _database + "|" + s.Name + "|" + s.Atom;
            lock (Lock)
            {
                if (Held.TryGetValue(key, out var holders)) holders.Remove(s);
            }
        }
    }
}
