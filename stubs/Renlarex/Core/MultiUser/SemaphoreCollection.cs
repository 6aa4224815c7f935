// Stand-in for the Renlarex host type Renlarex.Core.MultiUser.SemaphoreCollection: a list of held semaphores;
// Remove(s, true) releases the removed one, Dispose releases all still held.
using System;
using System.Collections.Generic;

namespace Renlarex.Core.MultiUser
{
    public class SemaphoreCollection : List<Semaphore>, IDisposable
    {
        public bool Remove(Semaphore semaphore, bool release)
        {
            var removed = Remove(semaphore);
            if (removed && release) semaphore.Release();
            return removed;
        }

        public void Dispose()
        {
            foreach (var s in this) s.Release();
            Clear();
        }
    }
}
