/*
 * Describes a hot spot question as named groups of rectangles, and reads and writes that structure
 * as XML by hand. Each group carries a point value and whether hitting it counts as correct. A
 * group's ReadXml walks its child elements and hands each rectangle element to
 * HotSpotRectangle.ReadXml, which builds the shape from edge attributes; WriteXml goes the other
 * way and emits edges rather than width and height. A point is a hit on a group when any of the
 * group's rectangles contains it.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using ValvoTia.Utilities;
using ValvoTia.TWQuestion.Models;

namespace ValvoTia.TWQuestion.Models {
    public class TWHotSpotQuestionModel : TWQuestionModel {
        public TWHotSpotQuestionModel() {
        }
        /// <summary>
        /// Because the list carries [XmlElement], each group serializes as a repeated group element
        /// directly inside this block.
        /// </summary>
        public class GroupBlock {

            [XmlElement]
            public List<HotSpotGroup> group { get; set; }

            public GroupBlock() {
                group = new List<HotSpotGroup>();
            }
        }
        /// <summary>
        /// Implements IXmlSerializable, so ReadXml and WriteXml below control its element layout
        /// instead of the serializer's field mapping.
        /// </summary>
        public class HotSpotGroup : IXmlSerializable {
            public String name;
            /// <summary>
            /// Nullable so that a group with no value element can be told apart from one worth
            /// zero. WriteXml omits the element when this is null.
            /// </summary>
            public double? value;
            public ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType valueType = ValvoTia.TWQuestion.Models.TWQuestionModel.TTValueType.Correct;
            public List<HotSpotRectangle> shapes = new List<HotSpotRectangle>();

            public void Add(HotSpotRectangle newSpot) {
                shapes.Add(newSpot);
            }

            /// <summary>
            /// Returns true as soon as one rectangle holds the point. An empty group never contains
            /// anything.
            /// </summary>
            public bool Contains(float x, float y) {
                foreach(HotSpotRectangle spot in shapes) {
                    if(spot.Contains(x, y)) {
                        return true;
                    }
                }
                return false;
            }

            public System.Xml.Schema.XmlSchema GetSchema() { throw new System.NotImplementedException(); }

            /// <summary>
            /// Expects the reader to be on the group start element and loops over children until
            /// the matching group end tag; an empty group element skips the loop. Each branch must
            /// consume its node, because the loop only moves forward through those calls.
            /// </summary>
            public void ReadXml(System.Xml.XmlReader reader) {
                if (reader.IsEmptyElement == false) {
                    reader.Read();
                    while (reader.NodeType != System.Xml.XmlNodeType.EndElement || reader.Name != "group") {
                        switch (reader.Name) {
                            // Steps into shapes, reads rectangles until the shapes end tag, then
                            // steps past that end tag.
                            case "shapes":
                                reader.Read();
                                while (reader.NodeType != System.Xml.XmlNodeType.EndElement || reader.Name != "shapes") {
                                    switch (reader.Name) {
                                        case "rectangle":
                                            HotSpotRectangle rect = new HotSpotRectangle();
                                            rect.ReadXml(reader);
                                            this.Add(rect);
                                            break;
                                        default:
                                            ValvoTia.Utilities.XmlUtilities.DestroyUnknownNode(reader);
                                            break;
                                    }
                                }
                                reader.Read();
                                break;
                            case "name":
                                this.name = reader.ReadElementContentAsString();
                                break;
                            case "value":
                                this.value = reader.ReadElementContentAsDouble();
                                break;
                            case "valuetype":
                                // The integer is cast to TTValueType unchanged, which matches the
                                // integer that WriteXml emits.
                                this.valueType = (TWQuestionModel.TTValueType)reader.ReadElementContentAsInt();
                                break;
                            default:
                                //Did not recognize this node.
                                ValvoTia.Utilities.XmlUtilities.DestroyUnknownNode(reader);
                                break;
                        }
                    }
                }
                // Moves past the group end tag, or past the whole element when it was empty, so
                // the caller resumes on the next sibling.
                reader.Read();
            }

            /// <summary>
            /// A group without rectangles writes no child elements at all. The value goes through
            /// XmlConvert so its number format does not depend on culture.
            /// </summary>
            public void WriteXml(System.Xml.XmlWriter writer) {
                if (this.shapes.Count > 0) {
                    if (this.name != null) {
                        writer.WriteElementString("name", this.name);
                    }
                    if (this.value != null) {
                        writer.WriteElementString("value", XmlConvert.ToString(this.value.Value));
                    }
                    writer.WriteElementString("valuetype", ((int)this.valueType).ToString());
                    writer.WriteStartElement("shapes");
                    foreach (HotSpotRectangle spot in this.shapes) {
                        spot.WriteXml(writer);
                    }
                    writer.WriteEndElement();
                }
            }
        }
        public class HotSpotRectangle : IXmlSerializable {
            private RectangleF rectangle;
            public RectangleF RawRectangle {
                get {
                    return this.rectangle;
                }
            }
            public PointF topLeft {
                get {
                    return new PointF(rectangle.Left, rectangle.Top);
                }
            }
            public PointF bottomRight {
                get {
                    return new PointF(rectangle.Left + rectangle.Width, rectangle.Top + rectangle.Height);
                }
            }
            public HotSpotRectangle() {
            }
            public HotSpotRectangle(RectangleF newRect) {
                rectangle = newRect;
            }
            /// <summary>
            /// RectangleF.Contains includes the left and top edges but not the right and bottom
            /// ones. So with left 10 and width 30, x=10 is a hit and x=40 is a miss.
            /// </summary>
            public bool Contains(float x, float y) {
                return rectangle.Contains(x, y);
            }

            public System.Xml.Schema.XmlSchema GetSchema() { throw new System.NotImplementedException(); }

            /// <summary>
            /// Tries the invariant culture first, then the current culture with thousands
            /// separators allowed. "12.5" parses on the first try; "12,5" fails it and becomes 12.5
            /// in a comma-decimal culture. When both attempts fail, or the attribute is missing,
            /// TryParse leaves 0.
            /// </summary>
            private static float ParseCoordinate(string text) {
                float result;
                if (!float.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out result)) {
                    float.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out result);
                }
                return result;
            }

            /// <summary>
            /// Builds the rectangle from its edges, so left 10, top 5, right 40, bottom 25 gives
            /// width 30 and height 20. It then reads past the rectangle element.
            /// </summary>
            public void ReadXml(System.Xml.XmlReader reader) {
                float left, top, right, bottom;
                left = ParseCoordinate(reader.GetAttribute("left"));
                top = ParseCoordinate(reader.GetAttribute("top"));
                right = ParseCoordinate(reader.GetAttribute("right"));
                bottom = ParseCoordinate(reader.GetAttribute("bottom"));
                rectangle = new RectangleF(left, top, right - left, bottom - top);
                reader.Read();
            }

            /// <summary>
            /// Writes the edges in the invariant culture, so ReadXml's first parsing attempt reads
            /// them back.
            /// </summary>
            public void WriteXml(System.Xml.XmlWriter writer) {
                writer.WriteStartElement("rectangle");
                writer.WriteAttributeString("left", rectangle.Left.ToString(CultureInfo.InvariantCulture));
                writer.WriteAttributeString("top", rectangle.Top.ToString(CultureInfo.InvariantCulture));
                writer.WriteAttributeString("right", rectangle.Right.ToString(CultureInfo.InvariantCulture));
                writer.WriteAttributeString("bottom", rectangle.Bottom.ToString(CultureInfo.InvariantCulture));
                writer.WriteEndElement();
            }
        }
        public GroupBlock areas = new GroupBlock();
        public string showCorrectAnswerAreas = ((bool)(true)).ToLorvoniaBoolean();
    }
}
