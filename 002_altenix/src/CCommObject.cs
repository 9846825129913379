using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace altenix
{
    /// <summary>
    /// a communication object of the symbol file (ETS_CO_ and ETS_COF_)
    /// </summary>
    public class CCommObject
    {
        public string Name;
        public ushort Number;

        /// <summary>
        /// name of the datapoint type as it stands in the symbol file, e.g. 1BIT
        /// </summary>
        public string DPT;

        /// <summary>
        /// the KNX configuration byte: bits 1..0 priority, 2 communication, 3 read, 4 write, 6 transmit, 7 update
        /// </summary>
        public ushort ObjectFlags;

        /// <summary>
        /// the KNX object type (0..14)
        /// </summary>
        public ushort ObjectSize;

        /// <summary>
        /// write every communication object as ComObject under Static/ComObjectTable, its ComObjectRef under
        /// Static/ComObjectRefs and its ComObjectRefRef in the parameter block of the channel
        /// </summary>
        public static void AddCommObjects()
        {
            XElement comObjectTable = CEtsApp.Xml_GetNode("Static", "ComObjectTable", "ParameterRefs", true);
            XElement comObjectRefs = CEtsApp.Xml_GetNode("Static", "ComObjectRefs", "ComObjectTable", true);
            foreach (CCommObject co in CEtsApp.EtsCommObjects.Values)
            {
                string id = CEtsApp.AppId + "_O-" + co.Number;
                XElement comObject = CEtsApp.Xml_GetOrAddElement(comObjectTable, "ComObject", "Id", id, Globals.config.CommObjectTemplate);
                comObject.SetAttributeValue("Number", co.Number);
                comObject.SetAttributeValue("Name", co.Name);
                comObject.SetAttributeValue("Text", co.Name);
                comObject.SetAttributeValue("ObjectSize", EtsValue(Globals.config.ObjectTypes, t => t.Value, t => t.ETSvalue, co.ObjectSize.ToString(), "object type", co));
                comObject.SetAttributeValue("DatapointType", EtsValue(Globals.config.DPTs, d => d.dptName, d => d.etsString, co.DPT, "DPT", co));
                comObject.SetAttributeValue("Priority", EtsValue(Globals.config.ObjectPriorities, p => p.Value, p => p.etsString, (co.ObjectFlags & 3).ToString(), "priority", co));
                comObject.SetAttributeValue("CommunicationFlag", Flag(co.ObjectFlags, 2));
                comObject.SetAttributeValue("ReadFlag", Flag(co.ObjectFlags, 3));
                comObject.SetAttributeValue("WriteFlag", Flag(co.ObjectFlags, 4));
                comObject.SetAttributeValue("TransmitFlag", Flag(co.ObjectFlags, 6));
                comObject.SetAttributeValue("UpdateFlag", Flag(co.ObjectFlags, 7));
                string refId = id + "_R-1";
                CEtsApp.Xml_GetOrAddElement(comObjectRefs, "ComObjectRef", "Id", refId, Globals.config.CommObjectRefTemplate).SetAttributeValue("RefId", id);
                CEtsApp.Xml_GetOrAddElement(CEtsApp.XML_dynamicChannelBrimenix, "ComObjectRefRef", "RefId", refId, Globals.config.CommObjectRefRefTemplate);
            }
        }

        private static string Flag(ushort flags, int bit)
        {
            return ((flags >> bit) & 1) == 1 ? "Enabled" : "Disabled";
        }

        /// <summary>
        /// the ETS text that the configuration gives for a value of the symbol file
        /// </summary>
        private static string EtsValue<T>(List<T> table, Func<T, string> value, Func<T, string> etsValue, string wanted, string what, CCommObject co) where T : class
        {
            T entry = table.FirstOrDefault(e => value(e) == wanted);
            if (entry == null)
                throw new Exception(string.Format("Unknown {0} {1} of communication object {2}", what, wanted, co.Name));
            return etsValue(entry);
        }
    }
}
