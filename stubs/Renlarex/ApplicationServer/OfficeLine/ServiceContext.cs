// Stand-in for the Renlarex host type Renlarex.ApplicationServer.OfficeLine.ServiceContext: the application server's
// context of the running service call; Current holds the company the host opened last and the ApplicationContext the
// host sets when it starts a macro.
using Renlarex.OfficeLine.Engine;

namespace Renlarex.ApplicationServer.OfficeLine
{
    public class ServiceContext
    {
        public ServiceContext(Mandant mandant) { Mandant = mandant; }

        public static ServiceContext Current { get; set; } = new ServiceContext(null);

        public Mandant Mandant { get; }
        public Renlarex.Core.ServerEnvironment.ApplicationContext ApplicationContext { get; set; }
    }
}
