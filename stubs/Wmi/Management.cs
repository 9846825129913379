// Stand-in for WMI (System.Management), a Windows service that these machines lack: Mono's
// System.Management throws NotImplementedException. Only what ToolKit.Utils calls: the query for
// the IP-enabled adapters' configuration, answered from this machine's real interfaces; each
// adapter that is up and not a loopback gives its IPv4 addresses and their subnet masks.
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace System.Management {
  public class ManagementObjectSearcher {
    // The query is the one Utils sends (Win32_NetworkAdapterConfiguration WHERE IPEnabled); it is
    // the only one this stand-in answers.
    public ManagementObjectSearcher(string queryString) { }

    public ManagementObjectCollection Get() {
      var adapters = new ManagementObjectCollection();
      foreach (NetworkInterface adapter in NetworkInterface.GetAllNetworkInterfaces()) {
        if (adapter.OperationalStatus != OperationalStatus.Up || adapter.NetworkInterfaceType == NetworkInterfaceType.Loopback)
          continue;
        var ip4 = adapter.GetIPProperties().UnicastAddresses.Where(u => u.Address.AddressFamily == AddressFamily.InterNetwork).ToList();
        if (ip4.Count == 0)
          continue;
        var adapterConfig = new ManagementObject();
        adapterConfig.Properties["IPAddress"] = ip4.Select(u => u.Address.ToString()).ToArray();
        adapterConfig.Properties["IPSubnet"] = ip4.Select(u => u.IPv4Mask.ToString()).ToArray();
        adapters.Add(adapterConfig);
      }
      return adapters;
    }
  }

  public class ManagementObjectCollection : List<ManagementObject> { }

  public class ManagementObject {
    internal readonly Dictionary<string, object> Properties = new Dictionary<string, object>();

    public object this[string propertyName] {
      get { return Properties[propertyName]; }
    }
  }
}
