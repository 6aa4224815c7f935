// Stand-in for the Renlarex host type Renlarex.Core.MultiUser.SerializationWaitHandle: serialises a kind of work
// (e.g. stock bookings) across connections: GetLockedHandle waits until it holds the named semaphore; Dispose
// releases it.
using System;
using System.Threading;

namespace Renlarex.Core.MultiUser
{
    public sealed class SerializationWaitHandle : IDisposable
    {
        private Semaphore _sema;
        private SerializationWaitHandle(Semaphore sema) { _sema = sema; }

        public string Name => _sema?.Name;

        public static SerializationWaitHandle GetLockedHandle(ISemaphoreService service, string name)
        {
            var sema = service.AquireSemaphore(name, "Serialization", SemaphoreLockMode.Exclusive);
            while (sema.Failed)
            {
                Thread.Sleep(100);
                sema = service.AquireSemaphore(name, "Serialization", SemaphoreLockMode.Exclusive);
            }
            return new SerializationWaitHandle(sema);
        }

        public void Dispose()
        {
            _sema?.Dispose();
            _sema = null;
        }
    }
}
