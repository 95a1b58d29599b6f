/*
 * Skips the reader's current node. An element is consumed with its whole subtree through
 * ReadOuterXml, any other node is read past, and NodeType None, meaning the reader is positioned
 * on no node, throws.
 */
using System.Xml;

namespace QualeNo.Utilities
{
    static class XmlUtilities
    {
        internal static void DestroyUnknownNode(XmlReader reader)
        {
            switch (reader.NodeType)
            {
                case XmlNodeType.None:
                    throw new System.Exception("XML Parsing Expception");

                case XmlNodeType.Element:
                    reader.ReadOuterXml();
                    break;

                default:
                    reader.Read();
                    break;
            }
        }
    }
}
