using System.Linq;
using System.Xml.Linq;

namespace altenix
{
    /// <summary>
    /// a parameter type used within the symbol file, as configured in the data types of the ini
    /// </summary>
    public class CParameterType
    {
        /// <summary>
        /// name of the type as it stands in the symbol file, e.g. uint8
        /// </summary>
        public string TypeName;

        /// <summary>
        /// the ETS type element of the configuration, e.g. TypeNumber
        /// </summary>
        public XElement Tag;

        /// <summary>
        /// search the configured data types for the type of a name and keep a found type once
        /// </summary>
        /// <param name="name">a parameter name that starts with its type (uint8_speed), or a bare type name (uint8)</param>
        /// <param name="isParameterName">true if name is a parameter name</param>
        /// <returns>the kept type, or null if no data type fits</returns>
        public static CParameterType CheckForDefaultDataTypes(string name, bool isParameterName)
        {
            CIni.CDataTyp dataType = Globals.config.DataTypes.FirstOrDefault(dt => isParameterName ? name.StartsWith(dt.Stack + "_") : name == dt.Stack);
            if (dataType == null)
                return null;
            if (!CEtsApp.parameterTypes.ContainsKey(dataType.Stack))
                CEtsApp.parameterTypes.Add(dataType.Stack, new CParameterType { TypeName = dataType.Stack, Tag = dataType.Tag });
            return CEtsApp.parameterTypes[dataType.Stack];
        }

        /// <summary>
        /// the ETS id of a parameter type
        /// </summary>
        public static string Id(string typeName)
        {
            return CEtsApp.AppId + "_PT-" + typeName;
        }

        /// <summary>
        /// write every kept type as ParameterType under Static/ParameterTypes
        /// </summary>
        public static void AddTypes()
        {
            XElement parameterTypes = CEtsApp.Xml_GetNode("Static", "ParameterTypes", "Code", true);
            foreach (CParameterType type in CEtsApp.parameterTypes.Values)
            {
                XElement parameterType = CEtsApp.Xml_GetOrAddElement(parameterTypes, "ParameterType", "Id", Id(type.TypeName), new XElement("ParameterType"));
                parameterType.SetAttributeValue("Name", type.TypeName);
                parameterType.ReplaceNodes(new XElement(type.Tag));
            }
        }
    }
}
