using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;

namespace belnetor.Shared
{
    /// <summary>
    /// The client machine of a terminal-server session: the session's CLIENTNAME, or this machine
    /// when the program runs locally.
    /// </summary>
    public class ServerData
    {
        public string ClientComputerName()
        {
            var client = Environment.GetEnvironmentVariable("CLIENTNAME");
            return string.IsNullOrWhiteSpace(client) || client == "Console" ? Environment.MachineName : client;
        }

        public string ClientComputerIpAdresse()
        {
            var address = Dns.GetHostAddresses(ClientComputerName()).FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork);
            return address?.ToString();
        }
    }
}
