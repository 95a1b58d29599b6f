' Ranking data links session questions to items placed on up to three axes and turns the answers
' into per-item scores. TTRankingData owns the item list, the question links and the three axis
' labels. GetResults clears every item's X, Y and Z, then for each link asks the parent session
' for the matching question's results and adds them to the linked item's coordinate on that axis.
' The XML form nests an items element before a questions element inside rankingdata, and that
' order matters: each question link stores item GUIDs that are looked up among the items already
' loaded. SaveText and LoadText wrap the same writers and readers around an in-memory UTF-8
' string.
Imports System.IO
Imports System.Xml

Public Class TTRankingData
    ''' <summary>
    ''' After Load, the question links hold references to objects in this list, so scores GetResults
    ''' writes through a link show up in the list it returns.
    ''' </summary>
    Dim _items As New List(Of TTRankingItem)
    Private _questions As New List(Of TTRankingQuestionInfo)
    ''' <summary>
    ''' Axis labels indexed 0 = X, 1 = Y, 2 = Z, matching TTRankingQuestionInfo.Criteria; the array
    ''' keeps three entries so the axis properties can index it directly.
    ''' </summary>
    Private _Criteria() As String = {String.Empty, String.Empty, String.Empty}

    Public Property ID As Guid = Guid.NewGuid

    Private _Parent As TTSession
    ''' <summary>
    ''' Linear search by ID; returns Nothing when no item matches, which leaves a question link
    ''' unset during loading.
    ''' </summary>
    Friend Function FindItemByGuid(oGUID As Guid) As TTRankingItem
        For Each item In _items
            If item.ID = oGUID Then Return item
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only the first question link is checked: the data counts as paired when that link has a
    ''' second item, and as unpaired when there are no questions at all.
    ''' </summary>
    Public ReadOnly Property IsPaired As Boolean
        Get
            If _questions.Count > 0 AndAlso _questions(0).SecondItem IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Scale defaults to 10; GetResults needs the session, because it looks up each question
    ''' through it.
    ''' </summary>
    Public Sub New(Optional ByVal oSession As TTSession = Nothing)
        Scale = 10
        _Parent = oSession
    End Sub
    ''' <summary>
    ''' The passed lists are stored as given, not copied. Only the first three criteria strings are
    ''' used and missing ones become empty, so a two-element array leaves ZAxis empty.
    ''' </summary>
    Public Sub New(ByVal oSession As TTSession, ByVal oItems As List(Of TTRankingItem), ByVal oQuestions As List(Of TTRankingQuestionInfo), ByVal saCriteria() As String)
        Scale = 10
        _Parent = oSession
        _items = oItems
        _questions = oQuestions

        If saCriteria.Length > 0 Then
            _Criteria(0) = saCriteria(0)
        Else
            _Criteria(0) = String.Empty
        End If

        If saCriteria.Length > 1 Then
            _Criteria(1) = saCriteria(1)
        Else
            _Criteria(1) = String.Empty
        End If
        If saCriteria.Length > 2 Then
            _Criteria(2) = saCriteria(2)
        Else
            _Criteria(2) = String.Empty
        End If
    End Sub

    Public Property Scale As Integer
    Public Property XAxis As String
        Get
            Return _Criteria(0)
        End Get
        Set(value As String)
            _Criteria(0) = value
        End Set
    End Property
    Public Property YAxis As String
        Get
            Return _Criteria(1)
        End Get
        Set(value As String)
            _Criteria(1) = value
        End Set
    End Property
    Public Property ZAxis As String
        Get
            Return _Criteria(2)
        End Get
        Set(value As String)
            _Criteria(2) = value
        End Set
    End Property

    Public Property Items As List(Of TTRankingItem)
        Get
            Return _items
        End Get
        Set(value As List(Of TTRankingItem))
            _items = value
        End Set
    End Property

    Public Property Questions As List(Of TTRankingQuestionInfo)
        Get
            Return _questions
        End Get
        Set(value As List(Of TTRankingQuestionInfo))
            _questions = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the scores from scratch on every call and returns the same item list it updates;
    ''' oParts is handed unchanged to each question's GetResults.
    ''' </summary>
    Public Function GetResults(Optional oParts As List(Of TTParticipant) = Nothing) As List(Of TTRankingItem)
        ' Resets all three coordinates, including Z, which the one-argument item constructor sets
        ' to 1, so that repeated calls don't add paired scores on top of old ones.
        For Each item In _items
            item.X = 0
            item.Y = 0
            item.Z = 0
        Next

        For Each quest In _questions
            Dim Total As Double = 0

            ' A link whose question the session cannot find is skipped, and its items stay at zero
            ' on that axis.
            Dim oQuestion = _Parent.FindQuestionByRepollID(New Guid(quest.GUID))
            If oQuestion IsNot Nothing Then

                Dim oResults = oQuestion.GetResults(oParts)

                Dim oResultsCount = oResults.Responders
                ' With no responders the divisor becomes 1 to avoid dividing by zero; the sums are
                ' then raw counts rather than fractions.
                If oResultsCount = 0 Then
                    oResultsCount = 1
                End If
                ' Paired comparison: the first option's share goes to the first item and the
                ' second option's share to the second, and a third option, when present, is split
                ' evenly. With 10 responders and counts 6, 3, 1 the first item gains 0.6 + 0.05 =
                ' 0.65 and the second gains 0.3 + 0.05 = 0.35. Using += lets several pair
                ' questions on one axis add up.
                If quest.SecondItem IsNot Nothing Then
                    ' Criteria values outside 0 to 2 match no case and add nothing.
                    Select Case quest.Criteria
                        Case 0
                            quest.FirstItem.X += oResults(0).Count / oResultsCount
                            quest.SecondItem.X += oResults(1).Count / oResultsCount
                            If (oResults.Results.Count > 2) Then
                                quest.FirstItem.X += ((oResults(2).Count * 0.5) / oResultsCount)
                                quest.SecondItem.X += ((oResults(2).Count * 0.5) / oResultsCount)
                            End If
                        Case 1
                            quest.FirstItem.Y += oResults(0).Count / oResultsCount
                            quest.SecondItem.Y += oResults(1).Count / oResultsCount
                            If (oResults.Results.Count > 2) Then
                                quest.FirstItem.Y += ((oResults(2).Count * 0.5) / oResultsCount)
                                quest.SecondItem.Y += ((oResults(2).Count * 0.5) / oResultsCount)
                            End If
                        Case 2
                            quest.FirstItem.Z += oResults(0).Count / oResultsCount
                            quest.SecondItem.Z += oResults(1).Count / oResultsCount
                            If (oResults.Results.Count > 2) Then
                                quest.FirstItem.Z += ((oResults(2).Count * 0.5) / oResultsCount)
                                quest.SecondItem.Z += ((oResults(2).Count * 0.5) / oResultsCount)
                            End If
                    End Select
                Else
                    ' Single-item rating: option positions are weighted 1, 2, 3 and so on, and
                    ' dividing the total by the responders gives the mean position. Counts 2, 0, 3
                    ' with 5 responders give (2·1 + 0·2 + 3·3) / 5 = 2.2.
                    For intIndex As Integer = 0 To oResults.Results.Count - 1
                        Total += oResults(intIndex).Count * (intIndex + 1)
                    Next

                    ' This is a plain assignment, so if several unpaired links target the same
                    ' item and axis, the last one processed sets the value.
                    Select Case quest.Criteria
                        Case 0
                            quest.FirstItem.X = Total / oResultsCount
                        Case 1
                            quest.FirstItem.Y = Total / oResultsCount
                        Case 2
                            quest.FirstItem.Z = Total / oResultsCount
                    End Select
                End If
            End If
        Next

        Return _items
    End Function


    ''' <summary>
    ''' Writes one rankingdata element. Items are written before questions because Load looks up the
    ''' question links' item GUIDs among the items it has already read.
    ''' </summary>
    Public Sub Save(xWriter As Xml.XmlWriter)

        xWriter.WriteStartElement("rankingdata")
        XMLMethods.SimpleNode(xWriter, "guid", PublicMethods.ShowGUID(ID))
        ' Scale is written only for unpaired data; on load, a missing scale element leaves the
        ' current value in place.
        If IsPaired = False Then
            XMLMethods.SimpleNode(xWriter, "scale", Scale)
        End If
        XMLMethods.ConditionalNode(xWriter, "ispaired", IsPaired)
        XMLMethods.ConditionalNode(xWriter, "xcriteria", XAxis)
        XMLMethods.ConditionalNode(xWriter, "ycriteria", YAxis)
        XMLMethods.ConditionalNode(xWriter, "zcriteria", ZAxis)

        TTRankingItem.Save(xWriter, _items)
        TTRankingQuestionInfo.Save(xWriter, _questions)
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Expects the reader on the rankingdata start element and leaves it just past the matching end
    ''' tag. Child elements may come in any order, except that items must come before questions for
    ''' the links to find their items; unknown elements are discarded.
    ''' </summary>
    Friend Sub Load(srData As Xml.XmlReader)


        ' A reader already on an end element goes straight to the final Read.
        If Not srData.NodeType = XmlNodeType.EndElement Then
            srData.Read()
            Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "rankingdata"
                Select Case srData.Name
                    Case "guid"
                        ID = New Guid(XMLMethods.ReadXMLString(srData))
                    Case "scale"
                        ' Writes the auto-property's backing field directly.
                        Me._Scale = XMLMethods.ReadXMLInteger(srData)
                    Case "ispaired"
                        ' The paired flag is derived from the question links, so only the node is
                        ' consumed here.
                        srData.Read()
                        'we don't do anything with this, it's read from the question list
                    Case "xcriteria"
                        Me._Criteria(0) = XMLMethods.ReadXMLString(srData)
                    Case "ycriteria"
                        Me._Criteria(1) = XMLMethods.ReadXMLString(srData)
                    Case "zcriteria"
                        Me._Criteria(2) = XMLMethods.ReadXMLString(srData)
                    Case "items"
                        _items = TTRankingItem.Load(srData)
                    Case "questions"
                        _questions = TTRankingQuestionInfo.Load(srData, Me)

                    Case Else
                        XMLMethods.DestroyUnknownNode(srData)
                End Select
                XMLMethods.EatWhiteSpace(srData)

            Loop

        End If

        ' Moves past the current node, normally the closing rankingdata tag, so the caller's
        ' reader continues with what follows.
        srData.Read()

    End Sub

    ''' <summary>
    ''' Serializes this object alone as an indented UTF-8 XML document without a byte-order mark and
    ''' returns it as a string.
    ''' </summary>
    Public Function SaveText() As String

        Dim ms As New MemoryStream
        Dim settings As New XmlWriterSettings
        settings.Indent = True
        settings.IndentChars = Space(4)
        settings.Encoding = New System.Text.UTF8Encoding(False)

        Dim xWriter As XmlWriter = XmlWriter.Create(ms, settings)

        xWriter.WriteStartDocument()
        Save(xWriter)
        xWriter.WriteEndDocument()
        ' The flush is needed before ToArray; otherwise buffered output may be missing from the
        ' stream.
        xWriter.Flush()

        Return System.Text.Encoding.UTF8.GetString(ms.ToArray)

    End Function

    ''' <summary>
    ''' Fills this instance rather than creating a new one, and returns Me.
    ''' </summary>
    Public Function LoadText(sData As String) As TTRankingData

        Dim ms As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sData))
        Dim xmlTTData = XmlReader.Create(ms)

        ' Advances to the rankingdata element: other elements are skipped whole with ReadOuterXml,
        ' and any other node, such as the declaration or whitespace, is stepped over one at a
        ' time.
        Do Until xmlTTData.Name = "rankingdata"
            If xmlTTData.NodeType = XmlNodeType.Element Then
                xmlTTData.ReadOuterXml()
            Else
                xmlTTData.Read()
            End If
        Loop

        Load(xmlTTData)

        Return Me

    End Function

End Class

''' <summary>
''' One ranked entry, with an ID that question links refer to and X, Y, Z coordinates that
''' GetResults overwrites.
''' </summary>
Public Class TTRankingItem

    Public Sub New(sName As String)
        Name = sName
        X = 0
        Y = 0
        Z = 1
    End Sub

    Public Sub New(sName As String, dX As Double, dY As Double, dZ As Double)
        Name = sName
        X = dX
        Y = dY
        Z = dZ
    End Sub

    Public Name As String = String.Empty
    Public ID As Guid = Guid.NewGuid
    Public X As Double = 0
    Public Y As Double = 0
    Public Z As Double = 1

    ''' <summary>
    ''' Coordinates go into attributes, while the name and guid go into child elements; Create reads
    ''' them back the same way.
    ''' </summary>
    Private Sub Save(xWriter As XmlWriter)
        xWriter.WriteStartElement("item")
        xWriter.WriteAttributeString("x", X)
        xWriter.WriteAttributeString("y", Y)
        xWriter.WriteAttributeString("z", Z)
        xWriter.WriteElementString("name", Name)
        xWriter.WriteElementString("guid", PublicMethods.ShowGUID(ID))
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Expects the reader on an item start element. The attributes are read first, before Read
    ''' moves off the element, and are converted to Double implicitly. The loop then handles child
    ''' elements up to the closing item tag, which ReadEndElement consumes.
    ''' </summary>
    Public Shared Function Create(xReader As XmlReader) As TTRankingItem
        Dim oItem = New TTRankingItem(String.Empty)
        oItem.X = xReader.GetAttribute("x")
        oItem.Y = xReader.GetAttribute("y")
        oItem.Z = xReader.GetAttribute("z")
        xReader.Read()
        Do Until xReader.NodeType = XmlNodeType.EndElement AndAlso xReader.Name = "item"

            Select Case xReader.Name
                Case "name"
                    oItem.Name = XMLMethods.ReadXMLString(xReader)
                Case "guid"
                    oItem.ID = New Guid(XMLMethods.ReadXMLString(xReader))
                Case Else
                    XMLMethods.DestroyUnknownNode(xReader)


            End Select
            XMLMethods.EatWhiteSpace(xReader)
        Loop
        xReader.ReadEndElement()

        Return oItem
    End Function

    ''' <summary>
    ''' Writes the items wrapper even when the list is empty.
    ''' </summary>
    Friend Shared Sub Save(xWriter As XmlWriter, oList As List(Of TTRankingItem))
        xWriter.WriteStartElement("items")

        For Each oItem In oList
            oItem.Save(xWriter)
        Next

        xWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Produces a standalone document holding only the item list, in the form LoadText reads.
    ''' </summary>
    Public Shared Function SaveText(oList As List(Of TTRankingItem)) As String

        Dim ms As New MemoryStream
        Dim settings As New XmlWriterSettings
        settings.Indent = True
        settings.IndentChars = Space(4)
        settings.Encoding = New System.Text.UTF8Encoding(False)

        Dim xWriter As XmlWriter = XmlWriter.Create(ms, settings)

        xWriter.WriteStartDocument()
        Save(xWriter, oList)
        xWriter.WriteEndDocument()
        xWriter.Flush()

        Return System.Text.Encoding.UTF8.GetString(ms.ToArray)

    End Function

    ''' <summary>
    ''' An empty items element, or a reader on an end element, yields an empty list; in both cases
    ''' the final Read steps past the current node.
    ''' </summary>
    Friend Shared Function Load(srData As Xml.XmlReader) As List(Of TTRankingItem)
        Dim oList = New List(Of TTRankingItem)
        If Not srData.NodeType = XmlNodeType.EndElement AndAlso Not srData.IsEmptyElement Then
            srData.Read()
            Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "items"
                If srData.NodeType = XmlNodeType.Element AndAlso srData.Name = "item" Then ' there was some odd node order where an unknown node was labeled with the NodeType of "element"
                    Dim oItem = Create(srData)
                    If oItem IsNot Nothing Then
                        oList.Add(oItem)
                    End If
                Else
                    XMLMethods.DestroyUnknownNode(srData)
                End If

                XMLMethods.EatWhiteSpace(srData)
            Loop
        End If

        srData.Read()

        Return oList

    End Function

    ''' <summary>
    ''' Skips forward to the items element the same way TTRankingData.LoadText does, then parses it.
    ''' </summary>
    Public Shared Function LoadText(sData As String) As List(Of TTRankingItem)
        Dim ms As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sData))
        Dim xmlTTData = XmlReader.Create(ms)

        Do Until xmlTTData.Name = "items"
            If xmlTTData.NodeType = XmlNodeType.Element Then
                xmlTTData.ReadOuterXml()
            Else
                xmlTTData.Read()
            End If
        Loop

        Return Load(xmlTTData)
    End Function

End Class
''' <summary>
''' Links one session question, identified by its GUID string, to one or two items; Criteria chooses
''' the axis, with 0 = X, 1 = Y and 2 = Z.
''' </summary>
Public Class TTRankingQuestionInfo
    ''' <summary>
    ''' Single-item form: SecondItem stays Nothing, which sends GetResults down the averaged-rating
    ''' path.
    ''' </summary>
    Public Sub New(sGUID As String, sCriteria As Integer, iItem As TTRankingItem)
        GUID = sGUID
        Criteria = sCriteria
        FirstItem = iItem
        SecondItem = Nothing
    End Sub
    Public Sub New(sGUID As String, sCriteria As Integer, iFirstItem As TTRankingItem, iSecondItem As TTRankingItem)
        GUID = sGUID
        Criteria = sCriteria
        FirstItem = iFirstItem
        SecondItem = iSecondItem
    End Sub

    Public GUID As String = String.Empty
    Public Criteria As Integer
    Public FirstItem As TTRankingItem = Nothing
    Public SecondItem As TTRankingItem = Nothing

    ''' <summary>
    ''' Criteria is stored as a letter; any value outside 0 to 2 is written as x and so reloads as
    ''' 0.
    ''' </summary>
    Public Sub Save(xWriter As Xml.XmlWriter)
        xWriter.WriteStartElement("question")
        XMLMethods.SimpleNode(xWriter, "questionguid", GUID)
        Select Case Criteria
            Case 0 : XMLMethods.SimpleNode(xWriter, "criteria", "x")
            Case 1 : XMLMethods.SimpleNode(xWriter, "criteria", "y")
            Case 2 : XMLMethods.SimpleNode(xWriter, "criteria", "z")
            Case Else : XMLMethods.SimpleNode(xWriter, "criteria", "x")
        End Select
        ' Items are saved by GUID only, and FirstItem must be set.
        XMLMethods.SimpleNode(xWriter, "firstitem", PublicMethods.ShowGUID(FirstItem.ID))
        If SecondItem IsNot Nothing Then
            XMLMethods.ConditionalNode(xWriter, "seconditem", PublicMethods.ShowGUID(SecondItem.ID))
        End If
        xWriter.WriteEndElement()
    End Sub

    Public Shared Function Create(xReader As XmlReader, oData As TTRankingData) As TTRankingQuestionInfo
        ' Criteria starts at 0, so a missing or unrecognised criteria letter gives the X axis.
        Dim oQuestion = New TTRankingQuestionInfo("", 0, Nothing)
        xReader.Read()
        Do Until xReader.NodeType = XmlNodeType.EndElement AndAlso xReader.Name = "question"

            Select Case xReader.Name
                Case "questionguid"
                    oQuestion.GUID = XMLMethods.ReadXMLString(xReader)
                Case "criteria"
                    ' Letters are matched regardless of case.
                    Select Case LCase(XMLMethods.ReadXMLString(xReader))
                        Case "x"
                            oQuestion.Criteria = 0
                        Case "y"
                            oQuestion.Criteria = 1
                        Case "z"
                            oQuestion.Criteria = 2
                    End Select
                Case "firstitem"
                    ' Looked up among the items already loaded into oData; if the GUID is not
                    ' there, the link is left as Nothing.
                    oQuestion.FirstItem = oData.FindItemByGuid(New Guid(XMLMethods.ReadXMLString(xReader)))
                Case "seconditem"
                    oQuestion.SecondItem = oData.FindItemByGuid(New Guid(XMLMethods.ReadXMLString(xReader)))
                Case Else
                    XMLMethods.DestroyUnknownNode(xReader)


            End Select
            XMLMethods.EatWhiteSpace(xReader)
        Loop
        xReader.ReadEndElement()

        Return oQuestion
    End Function

    Friend Shared Sub Save(xWriter As XmlWriter, oList As List(Of TTRankingQuestionInfo))
        xWriter.WriteStartElement("questions")

        For Each oItem In oList
            oItem.Save(xWriter)
        Next

        xWriter.WriteEndElement()

    End Sub

    ''' <summary>
    ''' Same structure as TTRankingItem.Load; oData is passed down so that each link can look up its
    ''' items.
    ''' </summary>
    Friend Shared Function Load(srData As Xml.XmlReader, oData As TTRankingData) As List(Of TTRankingQuestionInfo)
        Dim oList = New List(Of TTRankingQuestionInfo)
        If Not srData.NodeType = XmlNodeType.EndElement AndAlso Not srData.IsEmptyElement Then
            srData.Read()
            Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "questions"
                If srData.NodeType = XmlNodeType.Element AndAlso srData.Name = "question" Then
                    Dim oQuest = Create(srData, oData)
                    If oQuest IsNot Nothing Then
                        oList.Add(oQuest)
                    End If
                Else
                    XMLMethods.DestroyUnknownNode(srData)
                End If

                XMLMethods.EatWhiteSpace(srData)
            Loop
        End If

        srData.Read()

        Return oList

    End Function

End Class
