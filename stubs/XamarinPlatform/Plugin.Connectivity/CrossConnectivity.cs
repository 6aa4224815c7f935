// Stand-in for Xam.Plugin.Connectivity (not served by NuGet here): IsRemoteReachable opens a
// real TCP connection to host:port within the timeout, as the plugin does on the devices.
using System;
using System.Net.Sockets;
using System.Threading.Tasks;

namespace Plugin.Connectivity.Abstractions
{
    public interface IConnectivity
    {
        bool IsConnected { get; }
        Task<bool> IsRemoteReachable(string host, int port = 80, int msTimeout = 5000);
    }
}

namespace Plugin.Connectivity
{
    using Plugin.Connectivity.Abstractions;

    public class ConnectivityImplementation : IConnectivity
    {
        /// <summary>
        /// This is always true, while the plugin reports whether the device actually has a network
        /// connection.
        /// </summary>
        public bool IsConnected => true;

        public async Task<bool> IsRemoteReachable(string host, int port = 80, int msTimeout = 5000)
        {
            if (string.IsNullOrWhiteSpace(host)) return false;
            host = host.Replace("http://", "").Replace("https://", "").TrimEnd('/');
            try
            {
                using (var client = new TcpClient())
                {
                    var connect = client.ConnectAsync(host, port);
                    var done = await Task.WhenAny(connect, Task.Delay(msTimeout));
                    return done == connect && !connect.IsFaulted && client.Connected;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }
    }

    public static class CrossConnectivity
    {
        static readonly Lazy<IConnectivity> _impl = new Lazy<IConnectivity>(() => new ConnectivityImplementation());
        public static bool IsSupported => true;
        public static IConnectivity Current => _impl.Value;
    }
}
