/*
 * Applies a symbol file to an ETS application file. The main window takes both paths from the
 * command line or from saved settings. One run reads the symbol file, backs up and loads the
 * application XML and validates it. It then builds nodes, parameter types, parameters and
 * communication objects, updates the address and association tables, and saves the file in place.
 * ReadAppFile must run before the table updates, because it sets CEtsApp.AppId,
 * CEtsApp.maskVersion and CodeSeg in shared static state. With two arguments the run starts at
 * once in batch mode, and errors are only logged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.IO;
using System.Xml.Linq;
using System.Reflection;
using ToolKit;
using System.Configuration;
using NLog;

namespace altenix
{
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Set only when two command-line arguments are given; while true, ExcpetionOut logs errors
        /// without showing a message box.
        /// </summary>
        private bool batchmode;
        /// <summary>
        /// Id of the application's code segment, set during ReadAppFile by whichever segment check
        /// the mask version selects.
        /// </summary>
        public static string CodeSeg;
        private CSymbolFile symbolFile = new CSymbolFile();

        public MainWindow()
        {
            try
            {
                InitializeComponent();
                LoggerInit();
                string assemblyPath = Assembly.GetAssembly(typeof(CIni)).Location;
                string directory = Path.GetDirectoryName(assemblyPath);
                string baseName = Path.GetFileNameWithoutExtension(assemblyPath);
                // The configuration is read from an XML file named after the assembly that holds
                // CIni (altenix.xml), in the same folder.
                string configFile = directory + "\\" + baseName + ".xml";
                versionText.Text = "Version: " + Assembly.GetExecutingAssembly().GetName().Version.ToString();
                Globals.config = CXmlBase<CIni>.Read(configFile);
                batchmode = false;
                // A single argument is taken as the application file and clears the symbol path;
                // two arguments are symbol file then application file, and processing starts
                // immediately.
                string[] args = App.Args;
                if (args != null && args.Length >= 1)
                {
                    tbSymbolFile.Text = "";
                    tbAppFile.Text = args[0];
                    if (args.Length >= 2)
                    {
                        batchmode = true;
                        tbSymbolFile.Text = args[0];
                        tbAppFile.Text = args[1];
                        // The window is shown and the run started from the constructor; btDo_Click
                        // closes the window when the run succeeds.
                        Show();
                        btDo_Click(this, null);
                    }
                }
                else
                {
                    // Without arguments, the paths that btDo_Click saved on the last run are
                    // restored.
                    tbSymbolFile.Text = altenix.Properties.Settings.Default.symbolInputFile;
                    tbAppFile.Text = altenix.Properties.Settings.Default.etsAppFile;
                }
            }
            catch (Exception ex)
            {
                ExcpetionOut(ex);
            }
        }

        /// <summary>
        /// Sends every level from Trace up to paramExport.txt in the application base directory,
        /// writing the message text only. The old file is deleted at startup, so it holds just the
        /// latest run. The constructor calls this before anything uses Globals.logger.
        /// </summary>
        private void LoggerInit()
        {
            NLog.Config.LoggingConfiguration config = new NLog.Config.LoggingConfiguration();
            NLog.Targets.FileTarget fileTarget = new NLog.Targets.FileTarget();
            config.AddTarget("file", fileTarget);
            fileTarget.FileName = "${basedir}/paramExport.txt";
            fileTarget.Layout = "${message}";
            fileTarget.DeleteOldFileOnStartup = true;
            NLog.Config.LoggingRule rule = new NLog.Config.LoggingRule("*", LogLevel.Trace, fileTarget);
            config.LoggingRules.Add(rule);
            LogManager.Configuration = config;
            Globals.logger = LogManager.GetLogger("Example");
        }

        private void btDo_Click(object sender, RoutedEventArgs e)
        {
            // The paths are saved before the try block, so they are kept even when processing
            // fails.
            altenix.Properties.Settings.Default.symbolInputFile = tbSymbolFile.Text;
            altenix.Properties.Settings.Default.etsAppFile = tbAppFile.Text;
            altenix.Properties.Settings.Default.Save();
            try
            {
                CEtsApp.InitGlobalVariables();
                symbolFile.ReadSymbolFile(tbSymbolFile.Text);
                // Backup copy with the current tick count appended, made before anything is
                // written; if the application file is missing, this throws and nothing else runs.
                File.Copy(tbAppFile.Text, tbAppFile.Text + "_" + DateTime.Now.Ticks);
                ReadAppFile(tbAppFile.Text);
                // From here the steps run in order on the document loaded by ReadAppFile.
                CEtsApp.CreateNodes();
                CParameterType.AddTypes();
                CParaType.AddParameter();
                CCommObject.AddCommObjects();
                UpdateAddressTable();
                // Must follow UpdateAddressTable, which may have just created the AddressTable
                // element that the association table is inserted after.
                UpdateAssociationTable();
                CEtsApp.RemoveBrimenixMarker();
                CEtsApp.xmlApp.Save(tbAppFile.Text);
                string content = File.ReadAllText(tbAppFile.Text);
                // LINQ to XML writes xmlns="" on elements with no namespace under a parent that
                // has a default namespace; removing the text makes them take the parent's
                // namespace when the file is read again.
                content = content.Replace("xmlns=\"\"", "");
                File.WriteAllText(tbAppFile.Text, content);
                // Reached only on success; after an exception the window stays open.
                Close();
            }
            catch (Exception ex)
            {
                ExcpetionOut(ex);
            }
        }

        private void UpdateAddressTable()
        {
            // Runs only when the mask version's generateAddrTable is exactly "yes".
            if (CEtsApp.maskVersion.generateAddrTable != "yes")
                return;
            XElement addressTable = CEtsApp.Xml_GetNode("Static", "AddressTable", "", false);
            XElement comObjectRefs = CEtsApp.Xml_GetNode("Static", "ComObjectRefs", "", false);
            if (addressTable == null)
            {
                // A missing table is built from the configured template and placed directly after
                // ComObjectRefs.
                addressTable = new XElement(Globals.config.AddressTableTemplate);
                comObjectRefs.AddAfterSelf(addressTable);
            }
            // MaxEntries takes the AddrMaxEntries address value from the symbol file.
            addressTable.Attribute("MaxEntries").SetValue(CEtsApp.EtsVariables["AddrMaxEntries"].Adresse);
        }

        private void UpdateAssociationTable()
        {
            // Uses the same generateAddrTable flag as the address table.
            if (CEtsApp.maskVersion.generateAddrTable != "yes")
                return;
            XElement associationTable = CEtsApp.Xml_GetNode("Static", "AssociationTable", "", false);
            XElement addressTable = CEtsApp.Xml_GetNode("Static", "AddressTable", "", false);
            if (associationTable == null)
            {
                associationTable = new XElement(Globals.config.AssociationTableTemplate);
                addressTable.AddAfterSelf(associationTable);
            }
            // MaxEntries takes the AssocMaxEntries address value from the symbol file.
            associationTable.Attribute("MaxEntries").SetValue(CEtsApp.EtsVariables["AssocMaxEntries"].Adresse);
        }

        private XElement CheckApplication()
        {
            // Matches by local name only, so an ApplicationProgram in any namespace and at any
            // depth counts; exactly one must exist.
            IEnumerable<XNode> programs = CEtsApp.xmlApp.Elements().DescendantNodesAndSelf()
                .Where(appprog => appprog is XElement && ((XElement)appprog).Name.LocalName == "ApplicationProgram");
            if (programs.Count() == 0)
                throw new Exception("The Applicationfile contains no application program");
            if (programs.Count() > 1)
                throw new Exception("The Applicationfile contains more than one application program");

            XElement application = programs.First() as XElement;
            CEtsApp.AppId = application.Attribute("Id").Value;
            if (CEtsApp.EtsVariables.ContainsKey("ManufacturerID") && CEtsApp.EtsVariables.ContainsKey("ApplicationID") && CEtsApp.EtsVariables.ContainsKey("ApplicationVersion"))
            {
                // For example, ManufacturerID 0x83, ApplicationID 0x1A and ApplicationVersion 0x10
                // give "M-0083_A-001A-10". A prefix match lets longer Ids pass, and a mismatch is
                // only logged.
                string expectedId = "M-" + CEtsApp.EtsVariables["ManufacturerID"].Adresse.ToString("X4")
                    + "_A-" + CEtsApp.EtsVariables["ApplicationID"].Adresse.ToString("X4")
                    + "-" + CEtsApp.EtsVariables["ApplicationVersion"].Adresse.ToString("X2");
                if (!CEtsApp.AppId.StartsWith(expectedId))
                    Globals.logger.Trace("Application ID does not match");
            }
            else
            {
                Globals.logger.Trace("Application ID not found in symbol file");
            }
            return application;
        }

        private void CheckMaskVersion(XElement application)
        {
            // For example, "MV-0705" becomes "0705", which must equal the id of a configured mask
            // version or an exception is thrown.
            string etsMaskVersion = application.Attribute("MaskVersion").Value;
            etsMaskVersion = etsMaskVersion.Replace("MV-", "");
            CEtsApp.maskVersion = Globals.config.MaskVersions.Where(mv => mv.id == etsMaskVersion).FirstOrDefault();
            if (CEtsApp.maskVersion == null)
                throw new Exception(string.Format("Unknown mask version {0}", etsMaskVersion));
            if (CEtsApp.EtsVariables.ContainsKey("MaskVersion"))
            {
                // The symbol value is formatted as four hex digits, 0x705 giving "0705", and
                // compared as a prefix; a mismatch is only logged.
                string symbolMaskVersion = CEtsApp.EtsVariables["MaskVersion"].Adresse.ToString("X4");
                if (!etsMaskVersion.StartsWith(symbolMaskVersion))
                    Globals.logger.Trace("Mask Version does not match");
            }
            else
            {
                Globals.logger.Trace("mask version not found in symbol file");
            }
            Globals.logger.Trace("appliation: {0}, ID: {1}, MaskVersion: {2}", application.Attribute("Name").Value, CEtsApp.AppId, etsMaskVersion);
        }

        private void CheckAbsoluteApplSegment()
        {
            // Looks for an AbsoluteSegment of this application whose Address, converted by
            // ToInteger, equals the ETS_parameter segment value.
            IEnumerable<XNode> segments = CEtsApp.xmlApp.Elements().DescendantNodesAndSelf()
                .Where(AbsSeg => AbsSeg is XElement
                    && ((XElement)AbsSeg).Name.LocalName == "AbsoluteSegment"
                    && ((XElement)AbsSeg).Attribute("Id").Value.StartsWith(CEtsApp.AppId)
                    && ((XElement)AbsSeg).Attribute("Address").Value.ToInteger() == CEtsApp.segments["ETS_parameter"]);
            if (segments.Count() == 0)
                throw new Exception("No absolute segment found. Did you import a s19 file?");
            // For example, ETS_parameter 0x4400 gives AppId followed by "_AS-4400".
            CodeSeg = string.Format("{0}{1:X4}", CEtsApp.AppId + "_AS-", CEtsApp.segments["ETS_parameter"]);
            Globals.logger.Trace("absolute segment found {0}", CodeSeg);
        }

        private void CheckRelativeApplSegment()
        {
            // Exactly one RelativeSegment of this application with LoadStateMachine "4" and Offset
            // "0" is accepted; none, several or a non-zero offset throws.
            IEnumerable<XNode> segments = CEtsApp.xmlApp.Elements().DescendantNodesAndSelf()
                .Where(RelSeg => RelSeg is XElement
                    && ((XElement)RelSeg).Name.LocalName == "RelativeSegment"
                    && ((XElement)RelSeg).Attribute("Id").Value.StartsWith(CEtsApp.AppId)
                    && ((XElement)RelSeg).Attribute("LoadStateMachine").Value == "4");
            if (segments.Count() == 0)
                throw new Exception("No relative segment whith LoadStateMachine=\"4\" found. Did you import a s19 file?");
            if (segments.Count() == 1)
            {
                XElement segment = segments.FirstOrDefault() as XElement;
                if (segment.Attribute("Offset").Value != "0")
                    throw new Exception("The relative segment offset must be \"0\"!");
                CodeSeg = segment.Attribute("Id").Value;
                Globals.logger.Trace("relative segment found {0}", CodeSeg);
            }
            else
            {
                throw new Exception("Only one relative segment allowed!");
            }
        }

        private void ReadAppFile(string etsApplFileName)
        {
            Globals.logger.Trace("-----------------------------------------");
            Globals.logger.Trace("reading ETS application: {0}", etsApplFileName);
            CEtsApp.xmlApp = new XDocumentX(etsApplFileName);
            // The default namespace is taken from the first node, which must be an element.
            CEtsApp.defaultNamespace = (CEtsApp.xmlApp.FirstNode as XElement).GetDefaultNamespace();
            // CheckApplication sets AppId, which both segment checks need. CheckMaskVersion sets
            // maskVersion, whose dataSegmentType selects the check; any value other than "abs" or
            // "rel" runs neither.
            XElement application = CheckApplication();
            CheckMaskVersion(application);
            if (CEtsApp.maskVersion.dataSegmentType == "abs")
                CheckAbsoluteApplSegment();
            if (CEtsApp.maskVersion.dataSegmentType == "rel")
                CheckRelativeApplSegment();
        }

        private void ExcpetionOut(Exception excp)
        {
            string message = "";
            // Walks the InnerException chain and puts each message on its own line.
            for (; excp != null; excp = excp.InnerException)
            {
                message = message + excp.Message + "\n";
            }
            Globals.logger.Error(message);
            if (!batchmode)
                MessageBox.Show(message);
        }

        private void button1_Click(object sender, RoutedEventArgs e)
        {
            GetOpenFile(tbSymbolFile, "Symbolfile (*.sym)|*.sym");
        }

        private void button2_Click(object sender, RoutedEventArgs e)
        {
            GetOpenFile(tbAppFile, "Manufact.tool Doc (*.mtxml)|*.mtxml");
        }

        private void GetOpenFile(TextBox tb, string Filter)
        {
            Microsoft.Win32.OpenFileDialog dialog = new Microsoft.Win32.OpenFileDialog();
            // An "all files" choice is added after the given filter; the text box changes only
            // when the user confirms the dialog.
            dialog.Filter = Filter + "| all (*.*)|*.*";
            bool? result = dialog.ShowDialog();
            if (result == true)
            {
                tb.Text = dialog.FileName;
            }
        }
    }

    /// <summary>
    /// Pairs a name with an address value; ToString returns the name.
    /// </summary>
    public class CEtsVariables
    {
        public string Name;
        public uint Adresse;

        public CEtsVariables()
        {
            Name = "";
            Adresse = 0u;
        }

        public CEtsVariables(string s, string adr)
        {
            Name = s;
            // adr is parsed as hexadecimal: "1A" gives 26. Convert.ToUInt32 with base 16 also
            // accepts a "0x" prefix, throws FormatException on other text and OverflowException
            // above 32 bits.
            Adresse = Convert.ToUInt32(adr, 16);
        }

        public override string ToString()
        {
            return Name;
        }
    }
}
