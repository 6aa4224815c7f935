// Stand-in for the Renlarex host: a named lock over all connections of a company, waited for until free and
// released on Dispose (Renlarex.Core.MultiUser.SerializationWaitHandle).
using System;
using System.Threading;

namespace Renlarex.Core.MultiUser
{
    public class SerializationWaitHandle : IDisposable
    {
        private readonly Semaphore _semaphore;

        private SerializationWaitHandle(Semaphore semaphore) { _semaphore = semaphore; }

        public static SerializationWaitHandle GetLockedHandle(MultiUserServiceMain service, string name)
        {
            Semaphore s;
            while ((s = service.AquireSemaphore("SerializationWaitHandle", name, SemaphoreLockMode.Exclusive)).Failed) Thread.Sleep(100);
            return new SerializationWaitHandle(s);
        }

        /// <summary>The same through the semaphore side of the multi-user service.</summary>
        public static SerializationWaitHandle GetLockedHandle(ISemaphoreService service, string name)
        {
            Semaphore s;
            while ((s = service.AquireSemaphore("SerializationWaitHandle", name, SemaphoreLockMode.Exclusive)).Failed) Thread.Sleep(100);
            return new SerializationWaitHandle(s);
        }

        public void Dispose() => _semaphore.Dispose();
    }
}
