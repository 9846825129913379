using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace ToolKit.Version
{
    /// <summary>
    /// The versions of an assembly's references, each with the dependentAssembly node that an
    /// application .config (configuration/runtime/assemblyBinding) holds for it.
    /// </summary>
    public class CAssemblyVers
    {
        public Dictionary<string, CVersNode> AssemblyVersion = new Dictionary<string, CVersNode>();
        private string configFile;

        /// <summary>
        /// Only the config file is read here; name and readOnly are taken as the callers pass them
        /// and change nothing.
        /// </summary>
        public CAssemblyVers(string configFile, string name, bool readOnly)
        {
            this.configFile = configFile;
        }

        public void AddAssembly(string name, string version)
        {
            AssemblyVersion[name] = new CVersNode(version);
        }

        /// <summary>
        /// Gives each added assembly the dependentAssembly node whose assemblyIdentity names it;
        /// the others keep a null node, and a missing config file leaves them all null.
        /// </summary>
        public void Getnodes()
        {
            if (!File.Exists(configFile)) return;
            var dependentAssemblies = XDocument.Load(configFile).Descendants().Where(e => e.Name.LocalName == "dependentAssembly");
            foreach (XElement dependentAssembly in dependentAssemblies)
            {
                XElement identity = dependentAssembly.Elements().FirstOrDefault(e => e.Name.LocalName == "assemblyIdentity");
                XAttribute name = identity == null ? null : identity.Attribute("name");
                if (name != null && AssemblyVersion.ContainsKey(name.Value))
                    AssemblyVersion[name.Value].Node = dependentAssembly;
            }
        }

        public class CVersNode
        {
            public string Version { get; set; }
            public XElement Node { get; set; }

            public CVersNode(string version)
            {
                Version = version;
            }
        }
    }
}
