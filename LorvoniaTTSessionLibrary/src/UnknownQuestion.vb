' Holds a question element of an unrecognized type so it can be read and written back without
' being scored. Load hands each child element to the base LoadChild, and Save writes it again
' under the name in _nodeName with its files, standards, responses and metadata. The scoring
' members give Nothing or zero.
Imports System.Xml

Public Class UnknownQuestion
    Inherits Lorvonia.TTSessionLibrary.TTQuestion
#Region "Construction"
    Const UNKNOWN As String = "unknown"

    Public Sub New(ByVal oParent As TTSession)
        MyBase.New(oParent)
        _nodeName = UNKNOWN

    End Sub
#End Region

    Public Overrides ReadOnly Property TPQuestionType() As TTQuestionType
        Get
            Return TTQuestionType.Unknown
        End Get
    End Property

#Region "Scoring"
    ''' <summary>
    ''' Returns the BaseQuestionType
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns TTQuestionType.Unknown</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property BaseQuestionType() As TTQuestionType
        Get
            Return TTQuestionType.Unknown
        End Get
    End Property

    Public Overrides Function GetResults(ByVal oList As ICollection(Of TTParticipant)) As TTResults
        Return Nothing
    End Function

    Public Overrides Function GetResults() As TTResults
        Return Nothing
    End Function

    Friend Overrides Function InternalScore(ByVal response As TTResponse) As Double
        Return 0
    End Function

#End Region

    ''' <summary>
    ''' Save writes whatever this holds as the element name.
    ''' </summary>
    Friend _nodeName As String

    Public ReadOnly Property NodeName
        Get
            Return _nodeName
        End Get
    End Property

    Public Overrides Sub Load(srData As XmlReader)
        ' A self-closing element has no children or end tag, so one Read moves past it.
        If srData.IsEmptyElement Then
            srData.Read()
            Return
        End If
        Dim iDepth As Integer = srData.Depth
        srData.Read()

        ' Ends only at the end tag at the element's own depth; nested end tags are read past and
        ' other nodes go to LoadChild.
        While srData.NodeType <> XmlNodeType.EndElement OrElse
                srData.Depth <> iDepth

            If srData.NodeType = XmlNodeType.EndElement Then
                srData.Read()
            Else
                MyBase.LoadChild(srData)
            End If
            XMLMethods.EatWhiteSpace(srData)
        End While
        ' Consumes the closing tag, leaving the reader on the node after this element.
        srData.Read()
    End Sub

    Public Overrides Sub Save(ByRef xWriter As XmlWriter, Optional ByVal bQuestionList As Boolean = False)
        xWriter.WriteStartElement(_nodeName)

        SaveChildren(xWriter, bQuestionList)

        If _Files.Count > 0 Then
            SaveFiles(xWriter, _Files)
        End If

        If Me.Standards.Count > 0 Then
            SaveStandards(xWriter)
        End If

        ' A question-list save keeps responses, history and wager out.
        If bQuestionList = False Then
            SaveResponses(xWriter)
            SaveResponseHistory(xWriter)
            SaveWager(xWriter)
        End If

        SaveMetadata(xWriter)

        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Marks the Question as asked without storing the response
    ''' </summary>
    ''' <param name="deviceID">The ID of the Responding Device</param>
    ''' <param name="response">The Response Value</param>
    ''' <param name="timeStamp">The time the Response was Received</param>
    ''' <returns>Nothing, as responses to an unknown question are not kept</returns>
    Public Overrides Function AddResponse(deviceID As String, response As String, timeStamp As Date) As TTResponse
        ' The response is dropped, yet the question still counts as asked.
        Me.Asked = True
        Return Nothing
    End Function


End Class
