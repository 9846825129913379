using System.Xml.Linq;

namespace ToolKit
{
    /// <summary>
    /// An XDocument loaded from a file.
    /// </summary>
    public class XDocumentX : XDocument
    {
        public XDocumentX(string fileName) : base(Load(fileName))
        {
        }
    }
}
