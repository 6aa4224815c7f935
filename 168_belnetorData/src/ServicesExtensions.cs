/*
 * Registers one ConnectionsManager, built through CreateInstance with a resolved logger, so the
 * saved global connection loads on first use.
 */
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace belnetor.Data;

public static class ServicesExtensions
{
    public static void AddAbaDataServices(this IServiceCollection services)
    {
        services.AddSingleton(s => ConnectionsManager.CreateInstance(
            s.GetRequiredService<ILogger<ConnectionsManager>>()
            ));
    }
}
