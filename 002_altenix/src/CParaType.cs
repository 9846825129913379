using System.Linq;
using System.Xml.Linq;

namespace altenix
{
    /// <summary>
    /// a parameter of the symbol file: PAR_ with its address in the parameter segment, or ETS_PV_ (virtual, no memory)
    /// </summary>
    public class CParaType
    {
        public string Name;
        public string TypeName;

        /// <summary>
        /// address of the parameter as given in the symbol file
        /// </summary>
        public uint Address;

        /// <summary>
        /// a virtual parameter has no memory
        /// </summary>
        public bool Virtual;

        public CParaType()
        {
        }

        public CParaType(string parapart, string adr)
        {
            Name = parapart;
            Address = System.Convert.ToUInt32(adr, 16);
        }

        public void InitVirtualParameter(string name, string type)
        {
            Name = name;
            TypeName = type;
            Virtual = true;
        }

        /// <summary>
        /// write every parameter as Parameter under Static/Parameters, its ParameterRef under Static/ParameterRefs
        /// and its ParameterRefRef in the parameter block of the channel; a parameter is found again by its name
        /// </summary>
        public static void AddParameter()
        {
            XElement parameters = CEtsApp.Xml_GetNode("Static", "Parameters", "ParameterTypes", true);
            XElement parameterRefs = CEtsApp.Xml_GetNode("Static", "ParameterRefs", "Parameters", true);
            foreach (CParaType para in CEtsApp.parameters.Values)
            {
                XElement parameter = CEtsApp.Xml_GetOrAddElement(parameters, "Parameter", "Name", para.Name, Globals.config.ParameterPattern);
                string id = parameter.Attribute("Id").Value;
                if (id == "")
                {
                    id = CEtsApp.AppId + "_P-" + (CEtsApp.GetMaxIdIndex(parameters, "Parameter", CEtsApp.AppId + "_P-") + 1);
                    parameter.SetAttributeValue("Id", id);
                }
                parameter.SetAttributeValue("Text", para.Name);
                parameter.SetAttributeValue("ParameterType", CParameterType.Id(para.TypeName));
                parameter.Elements().Where(e => e.Name.LocalName == "Memory").Remove();
                if (!para.Virtual)
                {
                    XElement memory = new XElement(Globals.config.MemoryNodeTemplate);
                    memory.SetAttributeValue("CodeSegment", MainWindow.CodeSeg);
                    memory.SetAttributeValue("Offset", para.Address - CEtsApp.segments["ETS_parameter"]);
                    memory.SetAttributeValue("BitOffset", 0);
                    parameter.Add(memory);
                }
                string refId = id + "_R-1";
                CEtsApp.Xml_GetOrAddElement(parameterRefs, "ParameterRef", "Id", refId, Globals.config.ParameterRefPattern).SetAttributeValue("RefId", id);
                CEtsApp.Xml_GetOrAddElement(CEtsApp.XML_dynamicChannelBrimenix, "ParameterRefRef", "RefId", refId, Globals.config.ParameterRefRefTemplate);
            }
        }
    }
}
