/*
 * Each test loads the shipped configuration and writes a fresh KNX application file with two
 * channels. It then drives CSymbolFile and the CEtsApp steps in the order the merge needs: read
 * symbols, open the application file, create nodes, add types and objects, strip the marker, then
 * save. The assertions check the stored symbol data, the channel numbering and the XML written
 * after a save and reload.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using altenix;
using Microsoft.VisualBasic.FileIO;
using NLog;
using ToolKit;
using Xunit;

// The classes that btDo_Click calls, on a symbol and an application file written here, with the
// shipped altenix.xml. MainWindow is WPF and does not load under Mono, so the steps that it holds
// (reading and checking the application file, AddParameter, the tables) are left out. CEtsApp is
// static: the tests stay in one class, which xunit runs one test at a time.
public class MergeTests {
  private const string AppId = "M-0083_A-0012-05-ABCD";
  /// <summary>
  /// xunit builds a new instance for each test, so every test gets its own random temporary folder
  /// and application file.
  /// </summary>
  private readonly string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
  private readonly string appFile;

  public MergeTests() {
    Directory.CreateDirectory(folder);
    appFile = Path.Combine(folder, "app.mtxml");
    // The channels are numbered 1 and 3, so the test can tell that CreateNodes numbers past the
    // last channel. Static holds Code and ParameterRefs, the names that AddTypes and
    // AddCommObjects pass to Xml_GetNode beside the node they ask for.
    File.WriteAllText(appFile, "<KNX xmlns=\"http://knx.org/xml/project/11\"><ManufacturerData><Manufacturer RefId=\"M-0083\"><ApplicationPrograms>"
      + "<ApplicationProgram Id=\"" + AppId + "\" Name=\"Hello\" MaskVersion=\"MV-0701\"><Static><Code /><ParameterRefs /></Static>"
      + "<Dynamic><Channel Id=\"" + AppId + "_CH-1\" Number=\"1\" /><Channel Id=\"" + AppId + "_CH-3\" Number=\"3\" /></Dynamic>"
      + "</ApplicationProgram></ApplicationPrograms></Manufacturer></ManufacturerData></KNX>");
    Globals.logger = LogManager.GetLogger("test");
    Globals.config = CXmlBase<CIni>.Read(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "altenix.xml"));
    // Clears the static CEtsApp dictionaries so that no symbols from an earlier test remain.
    CEtsApp.InitGlobalVariables();
  }

  private void ReadSymbols(params string[] lines) {
    string symFile = Path.Combine(folder, "app.sym");
    File.WriteAllLines(symFile, lines);
    new CSymbolFile().ReadSymbolFile(symFile);
  }

  /// <summary>
  /// Each line is a hexadecimal address, a space and a name. ETS_COF_level's 0x75F carries the
  /// object size 7 in its second byte and the flags 0x5F in its low byte. The ETS_CO_ addresses 0
  /// and 1 become the object numbers.
  /// </summary>
  private static readonly string[] Symbols = {
    "00004000 ETS_parameter", "000000FF ETS_AddrMaxEntries", "00004001 PAR_uint8_speed", "00004003 PAR_bits_mode",
    "00000000 ETS_TYP_int16", "00000000 ETS_PV_uint16__delay",
    "00000000 ETS_CO_1BIT__switch__1", "0000009C ETS_COF_switch", "0000075F ETS_COF_level", "00000001 ETS_CO_1BYTE__level__1"
  };

  private void OpenAppFile() {
    CEtsApp.xmlApp = new XDocumentX(appFile);
    CEtsApp.AppId = AppId;
  }

  [Fact]
  public void ReadSymbolFileFindsSegmentsVariablesParametersAndObjects() {
    ReadSymbols(Symbols);
    Assert.Equal(0x4000u, CEtsApp.segments["ETS_parameter"]);
    // The address 0xFF is stored under the name without its ETS_ prefix.
    Assert.Equal(255u, CEtsApp.EtsVariables["AddrMaxEntries"].Adresse);
    // uint8 comes from the name of PAR_uint8_speed and int16 from the ETS_TYP_ line. Neither bits
    // nor the uint16 of the virtual parameter adds a key.
    Assert.Equal(new[] { "uint8", "int16" }, CEtsApp.parameterTypes.Keys);
    CParaType speed = CEtsApp.parameters["uint8_speed"], mode = CEtsApp.parameters["bits_mode"], delay = CEtsApp.parameters["delay"];
    // The address stays as it is in the symbol file; the offset against ETS_parameter 0x4000 is
    // taken later, in AddParameter.
    Assert.Equal(new object[] { "uint8", 0x4001u, false }, new object[] { speed.TypeName, speed.Address, speed.Virtual });
    Assert.Equal("bits", mode.TypeName);
    Assert.Equal(new object[] { "uint16", true }, new object[] { delay.TypeName, delay.Virtual });
    CCommObject co = CEtsApp.EtsCommObjects["switch"], level = CEtsApp.EtsCommObjects["level"];
    Assert.Equal(new object[] { (ushort)0, "1BIT", (ushort)0x9C, (ushort)0 }, new object[] { co.Number, co.DPT, co.ObjectFlags, co.ObjectSize });
    Assert.Equal(new object[] { (ushort)1, "1BYTE", (ushort)0x5F, (ushort)7 }, new object[] { level.Number, level.DPT, level.ObjectFlags, level.ObjectSize });
  }

  [Fact]
  public void ReadSymbolFileRejectsMalformedLinesAndUnknownTypes() {
    // The second line has two spaces between the address and the name, so it is malformed.
    Assert.Throws<MalformedLineException>(() => ReadSymbols("00004000 ETS_parameter", "00004001  PAR_uint8_speed"));
    // The first, failing read already stored ETS_parameter, so the state is cleared before the
    // next read.
    CEtsApp.InitGlobalVariables();
    // float99 is not a configured data type.
    Assert.ThrowsAny<Exception>(() => ReadSymbols("00000000 ETS_TYP_float99"));
  }

  [Fact]
  public void CreateNodesAddsTheChannelOnceAfterTheExistingOnes() {
    OpenAppFile();
    CEtsApp.CreateNodes();
    CEtsApp.CreateNodes();
    XElement channel = CEtsApp.XML_dynamicChannelBrimenix.Parent;
    // Channel 4 follows the highest existing number, 3; the count plus one would give 3, which is
    // taken. The second CreateNodes call adds nothing.
    Assert.Equal(new[] { "1", "3", "4" }, CEtsApp.XML_dynamic.Elements().Where(e => e.Name.LocalName == "Channel").Select(e => e.Attribute("Number").Value));
    Assert.Equal(AppId + "_CH-4", channel.Attribute("Id").Value);
    Assert.Equal(AppId + "_PB-4", CEtsApp.XML_dynamicChannelBrimenix.Attribute("Id").Value);
  }

  // btDo_Click's steps for what runs here, up to the save and its xmlns="" pass.
  private XDocument Merge() {
    CEtsApp.InitGlobalVariables();
    ReadSymbols(Symbols);
    OpenAppFile();
    CEtsApp.CreateNodes();
    CParameterType.AddTypes();
    CCommObject.AddCommObjects();
    // Until RemoveBrimenixMarker runs, the entries added under the channel carry a BRIMENIX
    // attribute.
    Assert.Contains(CEtsApp.xmlApp.Descendants(), e => e.Name.LocalName == "ComObjectRefRef" && e.Attribute("BRIMENIX") != null);
    CEtsApp.RemoveBrimenixMarker();
    CEtsApp.xmlApp.Save(appFile);
    // Elements built from templates without the KNX namespace are saved with xmlns="". Removing it
    // puts them in the default KNX namespace when the file is reloaded, and that is the only
    // namespace that All matches.
    File.WriteAllText(appFile, File.ReadAllText(appFile).Replace("xmlns=\"\"", ""));
    return XDocument.Load(appFile);
  }

  private static XElement[] All(XDocument doc, string name) {
    return doc.Descendants(XName.Get(name, "http://knx.org/xml/project/11")).ToArray();
  }

  [Fact]
  public void MergeWritesTypesAndObjectsAsConfiguredAndASecondRunAddsNothing() {
    Merge();
    // The second merge runs on the file saved by the first, so every element has to be found again
    // by its id rather than added twice.
    XDocument doc = Merge();
    Assert.DoesNotContain("BRIMENIX", doc.ToString());
    Assert.Single(All(doc, "Channel"), c => c.Attribute("Name")?.Value == "altenix");
    XElement[] types = All(doc, "ParameterType");
    Assert.Equal(new[] { AppId + "_PT-uint8", AppId + "_PT-int16" }, types.Select(t => t.Attribute("Id").Value));
    // The size comes from the Tag that altenix.xml configures for uint8, which AddTypes copies
    // into the ParameterType.
    Assert.Equal("8", types[0].Elements().Single().Attribute("SizeInBit").Value);
    Assert.Equal(2, All(doc, "ComObject").Length);
    XElement co = All(doc, "ComObject").Single(o => o.Attribute("Name").Value == "switch");
    // The flags are 0x9C, binary 1001 1100. Bits 1..0 are 0, which the configuration maps to
    // System. Bits 2, 3, 4 and 7 are set, so the communication, read, write and update flags are
    // Enabled, and bit 6 is clear, so transmit is Disabled.
    Assert.Equal(new[] { AppId + "_O-0", "0", "1 Bit", "DPST-1-1", "System", "Enabled", "Enabled", "Enabled", "Disabled", "Enabled" },
      new[] { "Id", "Number", "ObjectSize", "DatapointType", "Priority", "CommunicationFlag", "ReadFlag", "WriteFlag", "TransmitFlag", "UpdateFlag" }.Select(a => co.Attribute(a).Value));
    XElement level = All(doc, "ComObject").Single(o => o.Attribute("Name").Value == "level");
    // The flags are 0x5F, binary 0101 1111. Bits 1..0 are 3, which maps to Low, bit 6 enables
    // transmit and bit 7 is clear, so update is Disabled. Object size 7 maps to 1 Byte.
    Assert.Equal(new[] { "1 Byte", "DPST-5-1", "Low", "Enabled", "Disabled" },
      new[] { "ObjectSize", "DatapointType", "Priority", "TransmitFlag", "UpdateFlag" }.Select(a => level.Attribute(a).Value));
    Assert.Equal(new[] { AppId + "_O-0", AppId + "_O-1" }, All(doc, "ComObjectRef").Select(r => r.Attribute("RefId").Value));
    Assert.Equal(new[] { AppId + "_O-0_R-1", AppId + "_O-1_R-1" }, All(doc, "ComObjectRefRef").Select(r => r.Attribute("RefId").Value));
  }
}
