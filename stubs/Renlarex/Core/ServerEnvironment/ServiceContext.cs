// Stand-in for the Renlarex host: the context of the running service call (Renlarex.Core.ServerEnvironment.ServiceContext);
// the host sets its ApplicationContext when it starts a macro.
namespace Renlarex.Core.ServerEnvironment
{
    public class ServiceContext
    {
        public static ServiceContext Current { get; } = new ServiceContext();
        public ApplicationContext ApplicationContext { get; set; }
    }
}
