using System;
using System.Xml;

namespace ValvoTia.Utilities
{
    internal static class XmlUtilities
    {
        #region Methods

        internal static void DestroyUnknownNode(XmlReader reader)
        {
            switch (reader.NodeType)
            {
                // Start node so skip over the entire node
                case XmlNodeType.Element:
                    reader.ReadOuterXml();
                break;

                // Nothing has been read yet
                case XmlNodeType.None:
                    throw (new Exception("XML Parsing Expception"));

                // Ignore
                default:
                    reader.Read(); // Eliminate the end node
            break;
            }
        }

        #endregion
    }
    

}
