/*
 * Finds the first IPv4 address on an active, non-loopback network interface, or falls back to the
 * loopback address.
 */
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace belnetor.Mde.Next.Resources
{
    /// <summary>The device's own network address, shown in the flyout menu.</summary>
    public static class TcpIpHelper
    {
        public static string GetIpAdress()
        {
            // Interfaces are scanned in the order the system lists them, and IPv6 addresses are
            // skipped.
            var address = NetworkInterface.GetAllNetworkInterfaces()
                .Where(n => n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                .SelectMany(n => n.GetIPProperties().UnicastAddresses)
                .Select(a => a.Address)
                .FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork);
            return address?.ToString() ?? "127.0.0.1";
        }
    }
}
