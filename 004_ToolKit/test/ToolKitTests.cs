/*
 * Tests the ToolKit helpers on real resources: temporary files, the network interfaces of this
 * machine, processes started through Utils.exec, and a Subversion repository built with svnadmin
 * and svn.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Xml.Linq;
using ToolKit;
using ToolKit.Encryption;
using ToolKit.Version;
using Xunit;

/// <summary>
/// A CXmlBase class with public fields, which Write and Read carry through a file.
/// </summary>
public class Settings : CXmlBase<Settings> {
  public string Name;
  public int Count;
}

// One class: the svn test changes the current folder, and xunit runs a class's tests one at a time.
public class ToolKitTests {
  private readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

  public ToolKitTests() {
    Directory.CreateDirectory(folder);
  }

  [Fact]
  public void XmlBaseWritesAndReadsAClass() {
    string file = Path.Combine(folder, "settings.xml");
    // Reading a file that does not exist still gives an object, with FileExist false and its
    // fields left at their defaults.
    Settings missing = Settings.Read(file);
    Assert.False(missing.FileExist);
    Assert.Null(missing.Name);
    new Settings { Name = "bcu", Count = 3 }.Write(file);
    Settings read = Settings.Read(file);
    Assert.True(read.FileExist);
    Assert.Equal("bcu", read.Name);
    Assert.Equal(3, read.Count);
  }

  [Fact]
  public void CryptCyclesTheKeyAndGivesTheDataBackAfterReset() {
    byte[] data = { 1, 2, 3, 4, 5 };
    var crypt = new CCrypt(new byte[] { 0x5A, 0xFF });
    byte[] secret = crypt.Crypt(data);
    // Each expected byte is the data byte XORed with the key byte at its position modulo the key
    // length: 1^0x5A=0x5B, 2^0xFF=0xFD, 3^0x5A=0x59.
    Assert.Equal(new byte[] { 0x5B, 0xFD, 0x59, 0xFB, 0x5F }, secret);
    crypt.Reset();
    // Reset restarts the key at its first byte, so crypting the output again gives the data back.
    Assert.Equal(data, crypt.Crypt(secret));
    crypt.Reset(new byte[] { 7 });
    // A one-byte key of 7 gives 1^7=6, 2^7=5 and so on.
    Assert.Equal(new byte[] { 6, 5, 4, 3, 2 }, crypt.Crypt(data));
  }

  [Fact]
  public void ValueHelpersRules() {
    Assert.True(Utils.IsBetween(1, 1, 5));
    Assert.True(Utils.IsBetween(5, 1, 5));
    Assert.False(Utils.IsBetween(6, 1, 5));
    // With the fourth argument true, the bounds themselves are outside, so 5 fails and 4 passes.
    Assert.False(Utils.IsBetween(5, 1, 5, true));
    Assert.True(Utils.IsBetween(4, 1, 5, true));
    Assert.True(Utils.IsBetween('c', 'a', 'z', true));
    Assert.True(Utils.IsArrayEqual<int>(null, null));
    Assert.False(Utils.IsArrayEqual(null, new[] { 1 }));
    Assert.False(Utils.IsArrayEqual(new[] { 1 }, null));
    Assert.False(Utils.IsArrayEqual(new[] { 1, 2 }, new[] { 1, 3 }));
    Assert.True(Utils.IsArrayEqual(new[] { 1, 2 }, new[] { 1, 2 }));
    // Each int keeps only its low byte: 256 gives 0 and -1 gives 255.
    Assert.Equal(new byte[] { 0, 255, 17 }, Utils.IntArray2ByteArray(new[] { 256, -1, 17 }));
  }

  [Fact]
  public void GetIP4AddressGivesAnIPv4AddressOfThisMachine() {
    IPAddress address = IPAddress.Parse(Utils.GetIP4Address());
    Assert.Equal(AddressFamily.InterNetwork, address.AddressFamily);
    Assert.Contains(address, NetworkInterface.GetAllNetworkInterfaces().SelectMany(n => n.GetIPProperties().UnicastAddresses).Select(u => u.Address));
  }

  [Fact]
  public void CalcBroadcastPacketForAnAddressOfThisMachine() {
    UnicastIPAddressInformation unicast = NetworkInterface.GetAllNetworkInterfaces()
      .Where(n => n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback)
      .Select(n => n.GetIPProperties().UnicastAddresses.First(u => u.Address.AddressFamily == AddressFamily.InterNetwork)).First();
    byte[] address = unicast.Address.GetAddressBytes(), mask = unicast.IPv4Mask.GetAddressBytes();
    // The broadcast address sets every host bit: each address byte ORed with its inverted mask
    // byte, so a host byte of 20 under a mask byte of 0 becomes 255.
    var expected = new IPAddress(address.Select((b, i) => (byte)(b | ~mask[i])).ToArray());
    Assert.Equal(expected, Utils.CalcBroadcastPacket(unicast.Address));
    // An address that belongs to no interface of this machine gives null.
    Assert.Null(Utils.CalcBroadcastPacket(IPAddress.Parse("198.51.100.7")));
  }

  [Fact]
  public void ReferencedAssembliesTakeTheVersionsThatTheConfigMoves() {
    // The config sits beside the ToolKit assembly, where the lookup reads it.
    string config = typeof(Utils).Assembly.Location + ".config";
    File.WriteAllText(config, "<configuration><runtime><assemblyBinding xmlns=\"urn:schemas-microsoft-com:asm.v1\">"
      + "<dependentAssembly><assemblyIdentity name=\"System.Xml.Linq\" /><bindingRedirect oldVersion=\"0.0.0.0-4.0.0.0\" newVersion=\"4.9.0.0\" /></dependentAssembly>"
      + "<dependentAssembly><assemblyIdentity name=\"System.Web\" /><bindingRedirect oldVersion=\"0.0.0.0-4.0.0.0\" newVersion=\"4.9.0.0\" />"
      + "<codeBase version=\"4.8.0.0\" href=\"web.dll\" /></dependentAssembly></assemblyBinding></runtime></configuration>");
    try {
      var names = Utils.GetNamesOfAssembliesReferencedBy(typeof(Utils).Assembly).ToList();
      Assert.Contains(typeof(XDocument).Assembly.FullName, names);
      Assert.Contains("ToolKit.exe.config, System.Xml.Linq, 4.9.0.0", names);
      Assert.Contains("ToolKit.exe.config, System.Web, 4.8.0.0", names);
      Assert.Equal(2, names.Count(n => n.StartsWith("ToolKit.exe.config")));
      // The test assembly references ToolKit, so it counts among ToolKit's dependents.
      Assert.Contains(typeof(ToolKitTests).Assembly, Utils.GetDependentAssemblies(typeof(Utils).Assembly));
    }
    finally {
      // The config is deleted so that no other test reads the redirects.
      File.Delete(config);
    }
  }

  [Fact]
  public void IsAssemblyDebugBuildTellsDebugFromRelease() {
    Assert.True(Utils.IsAssemblyDebugBuild(typeof(Utils).Assembly));
    Assert.False(Utils.IsAssemblyDebugBuild(typeof(Assert).Assembly));
  }

  [Fact]
  public void ExecGivesTheExitCode() {
    Assert.Equal(0, Utils.exec("true", ""));
    Assert.Equal(3, Utils.exec("sh", "-c \"exit 3\""));
  }

  [Fact]
  public void SvnListerReadsProjectsTagsAndSubtagsAndCommits() {
    string repo = Path.Combine(folder, "repo"), import = Path.Combine(folder, "import"), wc = Path.Combine(folder, "wc");
    // Knx gets the tags 1.0 and 1.2, and 1.2 holds a subtag Lib 3.4; Lib has only a trunk.
    Directory.CreateDirectory(Path.Combine(import, "root", "Knx", "tag", "1.0"));
    Directory.CreateDirectory(Path.Combine(import, "root", "Knx", "tag", "1.2", "subtag", "Lib", "3.4"));
    Directory.CreateDirectory(Path.Combine(import, "root", "Knx", "trunk"));
    Directory.CreateDirectory(Path.Combine(import, "root", "Lib", "trunk"));
    File.WriteAllText(Path.Combine(import, "root", "Knx", "trunk", "main.c"), "int main;\n");
    Assert.Equal(0, Utils.exec("svnadmin", "create " + repo));
    Assert.Equal(0, Utils.exec("svn", "import -q -m init " + import + " file://" + repo));
    Assert.Equal(0, Utils.exec("svn", "checkout -q file://" + repo + " " + wc));

    var lister = new CSvnLister(wc);
    var projects = lister.ReadProjs();
    Assert.Equal(new[] { "Knx", "Lib" }, projects.Keys.OrderBy(k => k));
    Assert.Equal("root/Knx/", projects["Knx"]);
    var tags = lister.ReadTags();
    Assert.Equal(new[] { "1.0", "1.2" }, tags["Knx"].OrderBy(t => t));
    // Lib has no tag folder, so its tag list is empty.
    Assert.Empty(tags["Lib"]);
    Assert.Equal(new[] { "3.4" }, lister.ReadSubtags("Knx", "1.2")["Lib"]);

    File.AppendAllText(Path.Combine(wc, "root", "Knx", "trunk", "main.c"), "int changed;\n");
    Directory.SetCurrentDirectory(wc);
    // Commit is given only the project map, so the working copy it commits is the current folder
    // set just above.
    lister.Commit(projects);
    // svnlook reads the file from the repository itself, and grep -q exits with 0 only if the
    // appended line was committed.
    Assert.Equal(0, Utils.exec("sh", "-c \"svnlook cat " + repo + " root/Knx/trunk/main.c | grep -q changed\""));
  }
}
