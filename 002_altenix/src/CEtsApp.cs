using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Xml.XPath;
using ToolKit;

namespace altenix
{
    /// <summary>
    /// handle the ets application facilities which are independent from the individual application to be handled in the derived classes
    /// </summary>
    public class CEtsApp
    {
        #region attribute declaration

        /// <summary>
        /// memory segments declared within symbolfile
        /// </summary>
        public static Dictionary<string, uint> segments;

        /// <summary>
        /// parameter types declared within symbolfile
        /// </summary>
        public static Dictionary<string, CParameterType> parameterTypes;

        /// <summary>
        /// parameters declared within symbolfile
        /// </summary>
        public static Dictionary<string, CParaType> parameters;

        /// <summary>
        /// global variables declared within symbolfile
        /// </summary>
        public static Dictionary<string, CEtsVariables> EtsVariables;

        /// <summary>
        /// communication objects declared within symbolfile
        /// </summary>
        public static Dictionary<string, CCommObject> EtsCommObjects;

        /// <summary>
        /// application id declared wihin symbolfile
        /// </summary>
        public static string AppId;

        /// <summary>
        /// the actual read xml file of the application to be modified
        /// </summary>
        public static XDocumentX xmlApp;
        /// <summary>
        /// the default namespace of the <see cref="xmlApp"/> file
        /// </summary>
        public static XNamespace defaultNamespace;
        /// <summary>
        /// meta information for mask versions 
        /// </summary>
        public static CIni.CMaskVersion maskVersion;
        /// <summary>
        /// xml node for the application program dynamic part
        /// </summary>
        public static XElement XML_dynamic;
        /// <summary>
        /// xml node for the dynamic node of the used channel
        /// </summary>
        public static XElement XML_dynamicChannelBrimenix;

        #endregion

        #region method implementation
        /// <summary>
        /// query the the xml document for a specific node
        /// </summary>
        /// <param name="root">the root node to be searched within</param>
        /// <param name="node">name of the node to be search for</param>
        /// <param name="addAfter">name of the node after which to be added if not found</param>
        /// <param name="create">if node is not found, create it</param>
        /// <returns></returns>
        public static XElement Xml_GetNode(string root, string node, string addAfter, bool create)
        {
            // Only the local name is compared, so a node is found whatever XML namespace it
            // carries. The first match in document order wins; a missing root throws.
            XElement rootNode = (from p in CEtsApp.xmlApp.Elements().DescendantNodesAndSelf() where p is XElement && (p as XElement).Name.LocalName == root select p as XElement).FirstOrDefault();
            if (rootNode == null) throw new Exception(string.Format("The node {0} is not existing", root));

            //search node within root
            XElement searchNode = (from p in rootNode.Elements().DescendantNodesAndSelf() where p is XElement && (p as XElement).Name.LocalName == node select p as XElement).FirstOrDefault();
            // With create false a missing node yields null, so callers must check the result.
            if (searchNode == null && create == true)
            {
                // An empty addAfter name never matches an element, so the new node then goes first
                // under the root.
                XElement addAfterNode = (from p in rootNode.Elements().DescendantNodesAndSelf() where p is XElement && (p as XElement).Name.LocalName == addAfter select p as XElement).FirstOrDefault();
                //node not found so create
                searchNode = new XElement(node);
                if (addAfterNode != null) addAfterNode.AddAfterSelf(searchNode);
                else rootNode.AddFirst(searchNode);
            }
            return searchNode;
        }

        /// <summary>
        /// search the children of a node for an element whose attribute has the given value; if not found add a
        /// copy of the template with that value. The element is marked with BRIMENIX, since the caller changes it
        /// </summary>
        /// <param name="parent">the node to be searched within</param>
        /// <param name="elementName">name of the element to be searched for</param>
        /// <param name="key">name of the attribute that identifies the element</param>
        /// <param name="value">value of that attribute</param>
        /// <param name="template">the element to be copied if not found</param>
        /// <returns></returns>
        public static XElement Xml_GetOrAddElement(XElement parent, string elementName, string key, string value, XElement template)
        {
            XElement element = parent.Elements().FirstOrDefault(e => e.Name.LocalName == elementName && (string)e.Attribute(key) == value);
            if (element == null)
            {
                element = new XElement(template);
                element.SetAttributeValue(key, value);
                parent.Add(element);
            }
            element.SetAttributeValue("BRIMENIX", "1");
            return element;
        }

        /// <summary>
        /// initialize all the global variables in order to get an empty space. Otherwise errors will occur if processing several files continuously! 
        /// </summary>
        public static void InitGlobalVariables()
        {
            //initialization of global variables in order to be able to process several files
            CEtsApp.segments = new Dictionary<string, uint>();
            // Every dictionary is replaced rather than cleared, so references kept from a previous
            // file no longer see new entries.
            CEtsApp.parameterTypes = new Dictionary<string, CParameterType>();
            CEtsApp.parameters = new Dictionary<string, CParaType>();
            CEtsApp.EtsVariables = new Dictionary<string, CEtsVariables>();
            CEtsApp.EtsCommObjects = new Dictionary<string, CCommObject>();
        }


        /// <summary>
        /// create the required basic application nodes
        /// </summary>
        public static void CreateNodes()
        {
            // Ensures a Code node under Static; passing an empty addAfter places a new one as
            // Static's first child.
            CEtsApp.Xml_GetNode("Static", "Code", "", true);

            // Dynamic is inserted after Static when absent, keeping Static ahead of it.
            CEtsApp.XML_dynamic = CEtsApp.Xml_GetNode("ApplicationProgram", "Dynamic", "Static", true);
            // The channel's parameter block is recognised by its InternalDescription being
            // "altenix", so reprocessing a file reuses it instead of adding a second channel.
            XML_dynamicChannelBrimenix = (from p in XML_dynamic.Elements().DescendantNodesAndSelf() where p is XElement && (p as XElement).Name.LocalName == "ParameterBlock" && (p as XElement).Attribute("InternalDescription") != null && (p as XElement).Attribute("InternalDescription").Value == "altenix" select p as XElement).FirstOrDefault();
            if (XML_dynamicChannelBrimenix == null)
            {
                // The template is copied into a new element, so the configuration's template stays
                // unchanged for the next file.
                XElement node = new XElement(Globals.config.ChannelTemplate);
                XML_dynamic.Add(node);
                // After adding the template the lookup runs again; the template must contain a
                // ParameterBlock with InternalDescription "altenix" or the Id assignment below
                // meets null.
                XML_dynamicChannelBrimenix = (from p in XML_dynamic.Elements().DescendantNodesAndSelf() where p is XElement && (p as XElement).Name.LocalName == "ParameterBlock" && (p as XElement).Attribute("InternalDescription") != null && (p as XElement).Attribute("InternalDescription").Value == "altenix" select p as XElement).FirstOrDefault();
                //ensure to increment the channel number index
                uint newChannelIndex = CEtsApp.GetMaxIdIndex(XML_dynamic, "Channel", CEtsApp.AppId + "_CH-") + 1;
                // GetMaxIdIndex runs after the new node is added but before it has an Id, so the
                // new channel itself is not counted; with channels _CH-1 and _CH-3 present the new
                // one becomes number 4.
                node.SetAttributeValue("Number", newChannelIndex);
                node.SetAttributeValue("Id", AppId + "_CH-" + newChannelIndex);
                // Channel and parameter block share the index, e.g. AppId_CH-4 and AppId_PB-4.
                XML_dynamicChannelBrimenix.SetAttributeValue("Id", AppId + "_PB-" + newChannelIndex);
            }
        }

        /// <summary>
        /// search within the node for the maximum ID
        /// </summary>
        /// <param name="node"></param>
        /// <param name="elementName"></param>
        /// <param name="idPrefix"></param>
        /// <returns></returns>
        public static uint GetMaxIdIndex(XElement node, string elementName, string idPrefix)
        {
            // Zero is returned when no matching element exists, so the first new index becomes 1.
            uint result = 0;
            //search max id within node
            var groupedQuery1 = from p2 in node.Elements().DescendantNodesAndSelf()
                                where p2 is XElement && (p2 as XElement).Name.LocalName.ToString() == elementName && (p2 as XElement).Attribute("Id").Value.StartsWith(idPrefix)
                                select (uint)(((p2 as XElement).Attribute("Id").Value.Substring((p2 as XElement).Attribute("Id").Value.LastIndexOf('-') + 1)).ToInteger());

            // Max throws on an empty sequence, hence the count check; the query is evaluated
            // twice.
            if (groupedQuery1.Count() > 0) result = groupedQuery1.Max();
            return result;
        }
        /// <summary>
        /// remove all BRIMENIX marker attributes in the XML 
        /// </summary>
        public static void RemoveBrimenixMarker()
        {
            //collect all items with a brimenix attribute and afterwords remove this
            var groupedQuery = from p in CEtsApp.xmlApp.Elements().DescendantNodesAndSelf() where p is XElement && (p as XElement).Attribute("BRIMENIX") != null select p as XElement;

            // The query is lazy; removing the attribute does not remove the element from the walk,
            // since the walk follows the tree and not the attribute.
            if (groupedQuery.Count() != 0)
            {
                foreach (XElement p in groupedQuery)
                {
                    // Only the BRIMENIX attribute is dropped; the elements themselves stay.
                    p.Attribute("BRIMENIX").Remove();
                }
            }
        }
        #endregion
    }
}
