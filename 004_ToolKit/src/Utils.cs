/*
 * Static helpers for a few separate jobs. They find a local or client IPv4 address and a subnet
 * broadcast address from WMI adapter data. They compare arrays, list assembly references with
 * versions taken from the assembly's .config file, and check debug builds. They also run a process
 * and report its exit code, and test whether a value lies in a range. The helpers share no state.
 * The reference helper feeds the dependency query, and the broadcast lookup relies on a private
 * bitwise helper.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Web;
using System.Reflection;
using ToolKit.Version;
using System.Xml.Linq;
using System.Diagnostics;
using System.Management;

namespace ToolKit
{
    public class Utils
    {

        /// <summary>
        /// Tries the current web request's client address first, then this host's name, and returns
        /// the first IPv4 result from DNS. It returns an empty string when neither yields one.
        /// </summary>
        public static string GetIP4Address()
        {
            string IP4Address = String.Empty;

            if (HttpContext.Current != null)
            {
                foreach (IPAddress IPA in Dns.GetHostAddresses(HttpContext.Current.Request.UserHostAddress))
                {
                    if (IPA.AddressFamily == AddressFamily.InterNetwork)
                    {
                        IP4Address = IPA.ToString();
                        break;
                    }
                }
            }
            if (IP4Address != String.Empty)
            {
                return IP4Address;
            }

            foreach (IPAddress IPA in Dns.GetHostAddresses(Dns.GetHostName()))
            {

                if (IPA.AddressFamily == AddressFamily.InterNetwork)
                {
                    IP4Address = IPA.ToString();
                    break;
                }
            }

            return IP4Address;
        }

        public static byte[] IntArray2ByteArray(int[] IntArray)
        {
            // Each int keeps only its low 8 bits in an unchecked context, so 300 becomes 44 and -1
            // becomes 255.
            var b = new byte[IntArray.Length];
            for (int i = 0; i < IntArray.Length; i++)
            {
                b[i] = (byte)IntArray[i];
            }
            return b;
        }

        /// <summary>
        /// Returns null when no IP-enabled adapter's first address matches ipAddress as text. Any
        /// other addresses on an adapter are never compared.
        /// </summary>
        public static IPAddress CalcBroadcastPacket(IPAddress ipAddress)
        {
            IPAddress broadCast = null;
            ManagementObjectSearcher mos = new ManagementObjectSearcher(
            "SELECT * FROM Win32_NetworkAdapterConfiguration " +
            "WHERE IPEnabled = 'TRUE'");
            ManagementObjectCollection moc = mos.Get();
            foreach (ManagementObject mo in moc)
            {
                string[] addresslist = (string[])mo["IPAddress"];
                string[] subnetlist = (string[])mo["IPSubnet"];
                if ((addresslist.Count() > 0) && (subnetlist.Count() > 0))
                {
                    // The broadcast is worked out for each adapter before the match test, but it
                    // is kept only for the matching adapter.
                    IPAddress broadcastip = GetBroadcastAddress(IPAddress.Parse(addresslist[0]), IPAddress.Parse(subnetlist[0]));
                    if (addresslist[0] == ipAddress.ToString())
                    {
                        broadCast = broadcastip;
                        break;
                    }
                }
            }

            return broadCast;
        }

        private static IPAddress GetBroadcastAddress(IPAddress ipAddress, IPAddress subnetMask)
        {
            byte[] ipAdressBytes = ipAddress.GetAddressBytes();
            byte[] subnetMaskBytes = subnetMask.GetAddressBytes();

            // An IPv4 address paired with an IPv6 mask (4 against 16 bytes) throws.
            if (ipAdressBytes.Length != subnetMaskBytes.Length)
                throw new ArgumentException("Both IP address and subnet mask should be of the same length");

            byte[] broadcastAddress = new byte[ipAdressBytes.Length];
            for (int i = 0; i < broadcastAddress.Length; i++)
                broadcastAddress[i] = (byte)(ipAdressBytes[i] | (subnetMaskBytes[i] ^ (byte)255));

            return new IPAddress(broadcastAddress);
        }

        /// <summary>
        /// Two null arrays count as equal. Elements are compared by their ToString text, so
        /// distinct objects that print the same match, and a null element throws.
        /// </summary>
        public static bool IsArrayEqual<T>(T[] a1, T[] a2)
        {
            bool bRet = true;
            if (a1 == null && a2 == null) { }
            else if (a1 == null) bRet = false;
            else if (a2 == null) bRet = false;
            else if (!(a1.Length == a2.Length)) bRet = false;
            else
            {
                for (int i = 0; i < a1.Length; i++)
                {
                    if (a1[i].ToString() != a2[i].ToString())
                    {
                        bRet = false;
                        break;
                    }
                }
            }
            return bRet;
        }

        /// <summary>
        /// Scans only the assemblies already loaded in the current AppDomain and keeps those whose
        /// reference list contains the analyzed assembly's full name.
        /// </summary>
        public static IEnumerable<Assembly> GetDependentAssemblies(Assembly analyzedAssembly)
        {
            return from assembly in AppDomain.CurrentDomain.GetAssemblies()
                   where GetNamesOfAssembliesReferencedBy(assembly).Contains(analyzedAssembly.FullName)
                   select assembly;
        }

        /// <summary>
        /// Returns the full names of the direct references. It appends, for each reference with a
        /// config node, an entry "&lt;name&gt;.exe.config, &lt;reference&gt;, &lt;version&gt;",
        /// whose version may be overridden by changeVersFromAppConf.
        /// </summary>
        public static IEnumerable<String> GetNamesOfAssembliesReferencedBy(Assembly assembly)
        {
            AssemblyName[] assemblyNames = assembly.GetReferencedAssemblies();
            var CAssVers = new CAssemblyVers(assembly.Location + ".config", "", false);
            foreach (var angVers in assemblyNames)
            {
                CAssVers.AddAssembly(angVers.Name, angVers.Version.ToString());
            }
            CAssVers.Getnodes();
            var retDepAssList = assemblyNames.Select(a => a.FullName).ToList();
            var keyvalList = (from x in CAssVers.AssemblyVersion.Select(a => a) 
                              where x.Value.Node != null 
                              select x).ToDictionary(x => x.Key, x => x.Value);
            changeVersFromAppConf(ref keyvalList);
            retDepAssList.AddRange( keyvalList.Select(a=> assembly.GetName().Name + ".exe.config, " + a.Key + ", " + a.Value.Version).ToList());
            return retDepAssList;
        }

        /// <summary>
        /// In each node, a codeBase version takes precedence over a bindingRedirect newVersion, and
        /// only the first element of each kind counts. Without either element the version stays as
        /// it was.
        /// </summary>
        private static void changeVersFromAppConf(ref Dictionary<string, CAssemblyVers.CVersNode> depAssVers)
        {
            foreach (var v in depAssVers.Values)
            {
                var redVerNodes = ((v.Node) as XElement).DescendantNodesAndSelf().Select(a => a).Where(a => (a as XElement) != null && ((XElement)a).Name.LocalName.ToString() == "codeBase").ToList();
                var bindRedNodes = ((v.Node) as XElement).DescendantNodesAndSelf().Select(a => a).Where(a => (a as XElement) != null && ((XElement)a).Name.LocalName.ToString() == "bindingRedirect").ToList();
                if (redVerNodes.Count > 0) v.Version = ((XElement)redVerNodes[0]).Attribute("version").Value;
                else if (bindRedNodes.Count > 0) v.Version = ((XElement)bindRedNodes[0]).Attribute("newVersion").Value;

            }

        }

        /// <summary>
        /// Uses JIT tracking on the first DebuggableAttribute as the debug marker. An assembly
        /// without the attribute counts as a release build.
        /// </summary>
        public static bool IsAssemblyDebugBuild(Assembly assembly)
        {
            foreach (var attribute in assembly.GetCustomAttributes(false))
            {
                var debuggableAttribute = attribute as DebuggableAttribute;
                if (debuggableAttribute != null)
                {
                    return debuggableAttribute.IsJITTrackingEnabled;
                }
            }
            return false;
        }

        public static int exec(string cmd, string args)
        {

            int retval = 0;

            Process p = new System.Diagnostics.Process();
            p.StartInfo.FileName = cmd;
            p.StartInfo.Arguments = args;
            p.StartInfo.RedirectStandardError = true;
            p.StartInfo.RedirectStandardOutput = true;
            p.StartInfo.UseShellExecute = false;
            p.Start();
            // Standard output is read to the end before standard error.
            string stdout = p.StandardOutput.ReadToEnd();
            string stderr = p.StandardError.ReadToEnd();
            p.WaitForExit();
            retval = p.ExitCode;
            // Only one stream is echoed: output on exit code 0, error text otherwise.
            if (retval == 0) Console.WriteLine(stdout);
            else Console.WriteLine(stderr);

            return retval;
        }

        /// <summary>
        /// With RealBetween the bounds are excluded, otherwise included. For example, val 5 with
        /// bounds 1 and 5 gives true, but false with RealBetween. The bounds call CompareTo, so
        /// mixed types such as int against long throw.
        /// </summary>
        public static bool IsBetween(IComparable val, IComparable lower, IComparable upper, bool RealBetween = false)
        {
            return (RealBetween) ? ((lower.CompareTo(val) < 0) && (upper.CompareTo(val) > 0)) : (((lower.CompareTo(val) <= 0) && !(upper.CompareTo(val) < 0)));

        }
    }
}
