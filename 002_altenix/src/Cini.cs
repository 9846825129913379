using System.Xml.Linq;
using System.Collections.Generic;
using ToolKit;
using System.Xml.Serialization;

namespace altenix
{
    /// <summary>
    /// class to handle the *.ini to configure the behaviour of the altenix tool
    /// </summary>
    public class CIni : CXmlBase<CIni>
    {
        /// <summary>
        /// Serialised under the property name ParameterPattern, not the field name.
        /// </summary>
        private XElement _ParameterTemplate;

        public XElement ParameterPattern
        {
            get { return _ParameterTemplate; }
            set { _ParameterTemplate = value; }
        }
        private XElement _ParameterRefTemplate;

        /// <summary>
        /// Serialised as ParameterRefPattern; the field name differs from the XML name.
        /// </summary>
        public XElement ParameterRefPattern
        {
            get { return _ParameterRefTemplate; }
            set { _ParameterRefTemplate = value; }
        }

        #region knx-20046 dependent pattern

        /// <summary>
        /// mask version of the project to configured 
        /// </summary>
        private List<CMaskVersion> _MaskVersions;

        /// <summary>
        /// get set mask versions
        /// </summary>
        [XmlArray]
        [XmlArrayItem(ElementName = "Mask")]
        public List<CMaskVersion> MaskVersions
        {
            get { return _MaskVersions; }
            set { _MaskVersions = value; }
        }

        /// <summary>
        /// object type
        /// </summary>
        private List<CObjectType> _ObjectType;

        /// <summary>
        /// get set data types for Group-Objects with generic "x" tags as non-scalable types according to the table 4.10 of the spec knx-20046 v1.2e-p2
        /// </summary>
        [XmlArray]
        [XmlArrayItem(ElementName = "ObjectType")]
        public List<CObjectType> ObjectTypes
        {
            get { return _ObjectType; }
            set { _ObjectType = value; }
        }

        /// <summary>
        /// dpt definitions
        /// </summary>
        private List<CDpt> _Dpt;

        /// <summary>
        /// get set dpts for Group-Objects with generic "x" tags as non-scalable types according to the table 4.10 of the spec knx-20046 v1.2e-p2
        /// </summary>
        [XmlArray]
        [XmlArrayItem(ElementName = "DPT")]
        public List<CDpt> DPTs
        {
            get { return _Dpt; }
            set { _Dpt = value; }
        }


        /// <summary>
        /// object priority
        /// </summary>
        private List<CPriority> _ObjectPriority;

        /// <summary>
        /// get set priorities for Group-Objects
        /// </summary>
        [XmlArray]
        [XmlArrayItem(ElementName = "Priority")]
        public List<CPriority> ObjectPriorities
        {
            get { return _ObjectPriority; }
            set { _ObjectPriority = value; }
        }


        /// <summary>
        /// data types
        /// </summary>
        private List<CDataTyp> _DataTyp;

        /// <summary>
        /// get set data types for Group-Objects with generic "x" tags as non-scalable types according to the table 4.10 of the spec knx-20046 v1.2e-p2
        /// </summary>
        [XmlArray]
        [XmlArrayItem(ElementName = "DataTyp")]
        public List<CDataTyp> DataTypes
        {
            get { return _DataTyp; }
            set { _DataTyp = value; }
        }


        /// <summary>
        /// get set the CommObjectTemplate
        /// </summary>
        public XElement CommObjectTemplate
        {
            get { return _ObjectTemplate; }
            set { _ObjectTemplate = value; }
        }
        private XElement _ObjectTemplate;


        /// <summary>
        /// get set the CommObjectRefTemplate
        /// </summary>
        public XElement CommObjectRefTemplate
        {
            get { return _ObjectRefTemplate; }
            set { _ObjectRefTemplate = value; }
        }
        private XElement _ObjectRefTemplate;

        /// <summary>
        /// get set the CommObjectRefRefTemplate
        /// </summary>
        public XElement CommObjectRefRefTemplate
        {
            get { return _ObjectRefRefTemplate; }
            set { _ObjectRefRefTemplate = value; }
        }
        private XElement _ObjectRefRefTemplate;

        /// <summary>
        /// get set the ParameterRefRefTemplate
        /// </summary>
        public XElement ParameterRefRefTemplate
        {
            get { return _ParameterRefRefTemplate; }
            set { _ParameterRefRefTemplate = value; }
        }
        private XElement _ParameterRefRefTemplate;

        /// <summary>
        /// get set the ChannelTemplate
        /// </summary>
        public XElement ChannelTemplate
        {
            get { return _ChannelTemplate; }
            set { _ChannelTemplate = value; }
        }
        private XElement _ChannelTemplate;


        /// <summary>
        /// get set the MemoryNodeTemplate
        /// </summary>
        public XElement MemoryNodeTemplate
        {
            get { return _MemoryNodeTemplate; }
            set { _MemoryNodeTemplate = value; }
        }
        private XElement _MemoryNodeTemplate;

        /// <summary>
        /// get set the AddressTableTemplate
        /// </summary>
        public XElement AddressTableTemplate
        {
            get { return _AddressTableTemplate; }
            set { _AddressTableTemplate = value; }
        }
        private XElement _AddressTableTemplate;

        /// <summary>
        /// get set the AssociationTableTemplate
        /// </summary>
        public XElement AssociationTableTemplate
        {
            get { return _AssociationTableTemplate; }
            set { _AssociationTableTemplate = value; }
        }
        private XElement _AssociationTableTemplate;
        #endregion

        /// <summary>
        /// class to descripe the mask versions depending on the CoStartId, CoEndID and respective area of the co array
        /// </summary>
        public class CMaskVersion
        {
            /// <summary>
            /// get set the id of the mask version like MV-57B0
            /// </summary>
            private string _Id;
            /// <summary>
            /// The XML attribute is ID in upper case while the property is named id.
            /// </summary>
            [XmlAttribute("ID")]
            public string id
            {
                get { return _Id; }
                set { _Id = value; }
            }

            /// <summary>
            /// get set the CoStartIndex
            /// </summary>
            private string _CoStartIndex;
            /// <summary>
            /// Kept as a string; any conversion to a number is left to whoever uses it.
            /// </summary>
            [XmlAttribute("CoStartIndex")]
            public string coStartIndex
            {
                get { return _CoStartIndex; }
                set { _CoStartIndex = value; }
            }

            /// <summary>
            /// get set the DataSegmentType
            /// </summary>
            private string _DataSegmentType;
            [XmlAttribute("DataSegmentType")]
            public string dataSegmentType
            {
                get { return _DataSegmentType; }
                set { _DataSegmentType = value; }
            }

            /// <summary>
            /// get set the GenerateAddrTable
            /// </summary>
            private string _GenerateAddrTable;
            /// <summary>
            /// Kept as text, not as a boolean, so its accepted values are decided where it is read.
            /// </summary>
            [XmlAttribute("GenerateAddrTable")]
            public string generateAddrTable
            {
                get { return _GenerateAddrTable; }
                set { _GenerateAddrTable = value; }
            }

        }

        /// <summary>
        /// class to specify the DataTyp
        /// </summary>
        public class CDataTyp
        {
            /// <summary>
            /// type of the data stack 
            /// </summary>
            private string _StackType;
            public string Stack
            {
                get { return _StackType; }
                set { _StackType = value; }
            }

            /// <summary>
            /// tag used within application.xml
            /// </summary>
            private XElement _Tag;
            /// <summary>
            /// Stored as an element so a complete application tag can be copied from the
            /// configuration.
            /// </summary>
            public XElement Tag
            {
                get { return _Tag; }
                set { _Tag = value; }
            }
        }

        /// <summary>
        /// list of object type to descible the knx object according to knx spec knx-20046 v1.2e-p2 based on column ESF
        /// </summary>
        public class CObjectType
        {
            /// <summary>
            /// get set the Object type as numerical value
            /// </summary>
            private string _ObjectType;
            /// <summary>
            /// The numeric type is held as text, so matching against it compares strings.
            /// </summary>
            [XmlAttribute("Value")]
            public string Value
            {
                get { return _ObjectType; }
                set { _ObjectType = value; }
            }

            /// <summary>
            /// get set the type that may be used to define the Group-Object-Type in the external-file
            /// </summary>
            private string _ETSvalue;
            [XmlAttribute("ETSvalue")]
            public string ETSvalue
            {
                get { return _ETSvalue; }
                set { _ETSvalue = value; }
            }
        }

        #region priority

        /// <summary>
        /// list of object priority to descible the knx object according to knx spec knx-20046 v1.2e-p2 based on column ESF
        /// </summary>
        public class CPriority
        {
            /// <summary>
            /// get set the Object priority as numerical value
            /// </summary>
            private string _Priority;
            [XmlAttribute("Value")]
            public string Value
            {
                get { return _Priority; }
                set { _Priority = value; }
            }

            /// <summary>
            /// get set the string that may be used to define the Group-Object priority in the external-file
            /// </summary>
            private string _EtsString;
            /// <summary>
            /// Both Value and etsString map to XML attributes; the attribute name etsString is
            /// lower case.
            /// </summary>
            [XmlAttribute("etsString")]
            public string etsString
            {
                get { return _EtsString; }
                set { _EtsString = value; }
            }
        }
        #endregion

        #region dpt

        /// <summary>
        /// list of object DPTs to descible the knx object according to knx spec knx-20046 v1.2e-p2 based on column ESF
        /// </summary>
        public class CDpt
        {
            /// <summary>
            /// get set the name of the DPT
            /// </summary>
            private string _DptString;
            /// <summary>
            /// The XML name is dptName although the field is called _DptString.
            /// </summary>
            [XmlAttribute("dptName")]
            public string dptName
            {
                get { return _DptString; }
                set { _DptString = value; }
            }

            /// <summary>
            /// get set the string that may be used to define the Group-Object DPT in the external-file
            /// </summary>
            private string _DptNumber;
            /// <summary>
            /// The field is named _DptNumber but it maps to the etsString attribute.
            /// </summary>
            [XmlAttribute("etsString")]
            public string etsString
            {
                get { return _DptNumber; }
                set { _DptNumber = value; }
            }
        }
        #endregion

        #region prefix/postfix
        /// <summary>
        /// definition to add a prefix/postfix based on memory/flag
        /// </summary>
        public class CPrePostfix
        {
        }
        #endregion

    }
}
