// Stand-in for the Renlarex host type Renlarex.Shared.ServiceModel.IEndpoint: a service endpoint of the application
// server (its address), as ServerConfigurationProxy hands it out.
namespace Renlarex.Shared.ServiceModel
{
    public interface IEndpoint
    {
        string Address { get; }
    }
}
