// Stands in for the Plugin.Connectivity package (CrossConnectivity.Current.IsConnected), which is
// not served here. The answer comes from System.Net.NetworkInformation: connected while any network
// interface is up, loopback included, since the settings point the app at this machine.
using System.Linq;
using System.Net.NetworkInformation;
using Plugin.Connectivity.Abstractions;

namespace Plugin.Connectivity.Abstractions
{
    public interface IConnectivity
    {
        bool IsConnected { get; }
    }
}

namespace Plugin.Connectivity
{
    public static class CrossConnectivity
    {
        public static IConnectivity Current { get; } = new Connectivity();

        private sealed class Connectivity : IConnectivity
        {
            public bool IsConnected =>
                NetworkInterface.GetAllNetworkInterfaces().Any(n => n.OperationalStatus == OperationalStatus.Up);
        }
    }
}
