using Autofac;

namespace belnetor.App.Server.Extensions
{
    /// <summary>
    /// A plug-in of the app server: Build registers its services in the server's container and
    /// starts what it runs (091's Bootstrapper: the serial-port listeners).
    /// </summary>
    public interface IBootstrapper
    {
        void Build(ContainerBuilder builder);
    }
}
