// Stand-in for the Renlarex host type Renlarex.Core.MultiUser.ISemaphoreService: the semaphore side of the multi-user
// service (MultiUserServiceMain implements it).
namespace Renlarex.Core.MultiUser
{
    public interface ISemaphoreService
    {
        Semaphore AquireSemaphore(string name, string atom, SemaphoreLockMode mode = SemaphoreLockMode.Lock);
    }
}
