// Stand-in for the Renlarex host: the application server's configuration (ServerConfigurationProxy): the SData
// endpoint the report viewer calls. Address: environment variable RENLAREX_SDATA_ENDPOINT, else 127.0.0.1.
using System;

namespace Renlarex.OfficeLine.Shared.ServerConfiguration
{
    public static class ServerConfigurationProxy
    {
        public static SDataEndpoint GetSDataHttpsEndpoint(bool useIntegratedSecurity)
        {
            var address = Environment.GetEnvironmentVariable("RENLAREX_SDATA_ENDPOINT");
            return new SDataEndpoint(string.IsNullOrWhiteSpace(address) ? "https://127.0.0.1:5493/sdata" : address, useIntegratedSecurity);
        }
    }

    public class SDataEndpoint : Renlarex.Shared.ServiceModel.IEndpoint
    {
        public SDataEndpoint(string address, bool useIntegratedSecurity)
        {
            Address = address;
            UseIntegratedSecurity = useIntegratedSecurity;
        }

        public string Address { get; }
        public bool UseIntegratedSecurity { get; }
        public override string ToString() => Address;
    }
}
