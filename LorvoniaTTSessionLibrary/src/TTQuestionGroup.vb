' Holds a session's named group of questions plus a list of referenced file paths, and reads and
' writes it as a "questiongroup" XML element. Save writes guid, name, message and content file
' first, then a files block and a questions block only when those lists are non-empty. On load,
' each child element goes through LoadChild. The questions block stores only question GUIDs, which
' are resolved against the owning session, so the session's questions must already be loaded
' before a group is read.
Imports System.Xml


Public Class TTQuestionGroup
    ''' <summary>
    ''' Owning session, used only to resolve question GUIDs while loading.
    ''' </summary>
    Private _Session As TTSession
    Public Property ID As Guid = Guid.NewGuid
    Public Property Name As String = String.Empty
    Public Property ContentFile As String = String.Empty
    Public Property Message As String = String.Empty

    Protected _files As New List(Of String)
    ''' <summary>
    ''' Nothing in this class adds to this list directly; LoadQuestions only sets each found
    ''' question's Group.
    ''' </summary>
    Friend _questions As New List(Of TTQuestion)

    Public Sub New(oSession As TTSession)
        _Session = oSession
    End Sub

    Public Sub AddFile(sFile As String)
        ' Trimming and turning backslashes into forward slashes makes " img\a.png" and "img/a.png"
        ' one entry, so only the first is kept; the comparison stays case-sensitive.
        Dim sNormalized As String = Replace(Trim(sFile), "\", "/")
        If Not _files.Contains(sNormalized) Then
            _files.Add(sNormalized)
        End If
    End Sub

    Public ReadOnly Property Files As IEnumerable(Of String)
        Get
            ' Hands out the internal list itself, so callers see files added later.
            Return _files
        End Get
    End Property

    Public ReadOnly Property QuestionCount As Integer
        Get
            Return _questions.Count
        End Get
    End Property


    ''' <summary>
    ''' Expects the reader on the "files" start tag. Each "path" value is held in sPath and only
    ''' committed when the enclosing "file" end tag is reached.
    ''' </summary>
    Protected Sub LoadFiles(srData As XmlReader)
        Dim sPath As String = String.Empty

        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "files"
            Select Case srData.Name
                Case "file"
                    If srData.NodeType = XmlNodeType.EndElement Then Me.AddFile(sPath)
                    srData.Read()
                Case "path"
                    sPath = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        ' Consumes the closing "files" tag so the caller's loop resumes at the next sibling.
        srData.Read()
    End Sub

    Protected Sub LoadQuestions(srData As XmlReader)
        Dim oQuestion As TTQuestion
        Dim gQuestionID As Guid = Guid.Empty

        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "questions"
            Select Case srData.Name
                Case "question"
                    ' The element text must be a valid GUID string, or the Guid constructor
                    ' throws; a GUID not found in the session is skipped silently.
                    gQuestionID = New Guid(XMLMethods.ReadXMLString(srData))
                    oQuestion = _Session.FindQuestionByID(gQuestionID)
                    'Just use this to assign the group.  The group will handle the list
                    If oQuestion IsNot Nothing Then
                        oQuestion.Group = Me
                    End If
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    Protected Sub SaveFiles(xWriter As XmlWriter)
        Dim sPath As String
        xWriter.WriteStartElement("files")
        For Each sPath In _files
            xWriter.WriteStartElement("file")
            XMLMethods.SimpleNode(xWriter, "path", sPath)
            xWriter.WriteEndElement()
        Next
        xWriter.WriteEndElement()
    End Sub

    Protected Sub SaveQuestions(xWriter As XmlWriter)
        xWriter.WriteStartElement("questions")
        Dim oQuestion As TTQuestion
        For Each oQuestion In _questions
            ' Writes only the GUID, which LoadQuestions later looks up again through the session.
            XMLMethods.SimpleNode(xWriter, "question", PublicMethods.ShowGUID(oQuestion.GUID))
        Next
        xWriter.WriteEndElement()
    End Sub

    Public Sub Save(ByRef xWriter As XmlWriter, Optional ByVal bQuestionList As Boolean = False)
        xWriter.WriteStartElement("questiongroup")
        ' Scalar children go first so guid and name precede the files and questions blocks.
        SaveChildren(xWriter, False)
        If _files.Count > 0 Then
            SaveFiles(xWriter)
        End If
        If _questions.Count > 0 Then
            SaveQuestions(xWriter)
        End If
        xWriter.WriteEndElement()
    End Sub

    Public Sub Load(srData As XmlReader)
        srData.Read()
        While srData.NodeType <> XmlNodeType.EndElement AndAlso srData.Name <> "shortanswer"
            LoadChild(srData)
            XMLMethods.EatWhiteSpace(srData)
        End While
        srData.Read()
    End Sub

    ''' <summary>
    ''' Always returns True. Unrecognized elements are discarded through DestroyUnknownNode rather
    ''' than stopping the load.
    ''' </summary>
    Protected Function LoadChild(srData As XmlReader) As Boolean
        Select Case srData.Name
            Case "guid"
                _ID = New Guid(XMLMethods.ReadXMLString(srData))
            Case "files"
                LoadFiles(srData)
            Case "name"
                _Name = XMLMethods.ReadXMLString(srData)
            Case "contentfile"
                _ContentFile = XMLMethods.ReadXMLString(srData)
            Case "questions"
                LoadQuestions(srData)
            Case "message"
                _Message = XMLMethods.ReadXMLString(srData)
            Case Else
                XMLMethods.DestroyUnknownNode(srData)
        End Select
        Return True
    End Function

    Protected Sub SaveChildren(ByRef xWriter As XmlWriter, Optional bQuestionList As Boolean = False)
        XMLMethods.SimpleNode(xWriter, "guid", PublicMethods.ShowGUID(_ID))
        XMLMethods.SimpleNode(xWriter, "name", Name)
        XMLMethods.ConditionalNode(xWriter, "message", _Message)
        XMLMethods.ConditionalNode(xWriter, "contentfile", ContentFile)
    End Sub
End Class
