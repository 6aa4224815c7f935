// Stand-in for the Renlarex host: the application server's context of a call (Renlarex.Core.ServerEnvironment.ApplicationContext):
// the company it runs for and the ticket of the signed-in user. The RealTimeData context derives from it.
namespace Renlarex.Core.ServerEnvironment
{
    public class ApplicationContext
    {
        public Renlarex.OfficeLine.Engine.Mandant Mandant { get; set; }
        public object Ticket { get; set; }
    }
}
