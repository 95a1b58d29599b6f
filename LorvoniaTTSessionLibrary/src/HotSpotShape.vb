' Contract for a shape that tests whether a point lies inside it and saves and loads itself as
' XML.
Imports System.Drawing
Imports System.Xml

Public Interface HotSpotShape
    Function ContainsPoint(ByVal point As PointF) As Boolean
    Sub Save(ByRef xWriter As XmlWriter)
    Sub Load(ByVal srData As XmlReader)
End Interface
