' Keeps a roster of participants together with an ordered set of column headers, and round-trips
' both through a "participantlist" XML element. Headers drive everything else: Save writes one
' node per header for every participant, and Load rebuilds headers before participants so each
' participant's columns are already known. Participants can be looked up by device ID, participant
' ID and upper-cased user ID. These dictionaries are shared with TTParticipant, which fills most
' of them, while AddParticipant(responder) matches a responder against them before creating
' anything new. Demographics are not stored but rebuilt on every read from group headers and, when
' a session is attached, from its group-assignment questions.
Imports System.Xml

Public Class TTParticipantList

    ''' <summary>
    ''' Header keys double as XML element names: SaveHeader writes header.Name as the element, and
    ''' LoadHeaders switches on the element name against these values, so changing one stops
    ''' existing files from loading those columns.
    ''' </summary>
    Public Const DEVICE_ID = "deviceid"
    Public Const FIRST_NAME = "firstname"
    Public Const LAST_NAME = "lastname"
    Public Const USER_ID = "userid"
    Public Const EMAIL_HEADER = "email"
    Public Const VOTING_WEIGHT = "votingweight"
    Public Const INITIAL_POINTS = "initialpoints"
    Public Const LORVONIA_ID = "lorvoniaid"
    Public Const LMS_ID = "lmsid"
    Public Const LMS_USERNAME = "lmsusername"
    Public Const ACTIVE_LICENSE = "activelicense"
    Public Const EXPIRATION = "licenseexpiration"


    ''' <summary>
    ''' Returns False unless the list has a user ID, first-name or last-name column; then it is True
    ''' as soon as any participant reports HasInfo, and False for an empty list.
    ''' </summary>
    Public ReadOnly Property HasUserInformation() As Boolean
        Get
            ' All three headers must be missing for the early exit; any one of them is enough to
            ' go on to scan the participants.
            If Not HeaderExists(USER_ID) AndAlso Not HeaderExists(FIRST_NAME) AndAlso
                    Not HeaderExists(LAST_NAME) Then Return False
            For i = 0 To _participants.Count - 1
                If _participants(i).HasInfo Then Return True
            Next
            Return False
        End Get

    End Property

    ''' <summary>
    ''' Order matters: Save writes headers in this order, and AddHeader and CopyHeader insert the
    ''' device-ID column at index 0 rather than appending it.
    ''' </summary>
    Friend _headers As New List(Of TTParticipantHeader)
    Public ReadOnly Property Headers() As IEnumerable(Of TTParticipantHeader)
        Get
            Return _headers
        End Get
    End Property
    ''' <summary>
    ''' Out-of-range indexes, negative included, give Nothing instead of throwing.
    ''' </summary>
    Public ReadOnly Property Headers(index As Integer) As TTParticipantHeader
        Get
            If index >= 0 AndAlso index < _headers.Count Then
                Return _headers(index)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Uses the same linear search as FindHeader, so it returns the first exact match or Nothing.
    ''' </summary>
    Public ReadOnly Property Header(lookupName As String) As TTParticipantHeader
        Get
            Dim index = FindHeader(lookupName)
            If index = -1 Then Return Nothing Else Return _headers(index)
        End Get
    End Property
    Public ReadOnly Property HeaderCount() As Integer
        Get
            Return _headers.Count
        End Get
    End Property
    ''' <summary>
    ''' Assigned to OriginalVersion by New and replaced whenever a loaded file carries a
    ''' ttxmlversion element.
    ''' </summary>
    Private Const DEFAULT_ORIGINAL_VERSION As String = "2011"
    ''' <summary>
    ''' Linear scan comparing with =, returning the first matching index or -1; AddHeader,
    ''' AddGroupHeader and CopyHeader refuse existing names, so a name normally appears once.
    ''' </summary>
    Private Function FindHeader(headerName As String) As Integer
        Dim i As Integer
        For i = 0 To _headers.Count - 1
            If _headers(i).Name = headerName Then Return i
        Next
        Return -1
    End Function
    ''' <summary>
    ''' The list is not left empty: a fresh device-ID header is added back, so the device column
    ''' survives a header reset, unlike Clear.
    ''' </summary>
    Public Sub ClearHeaders()
        _headers.Clear()
        _headers.Add(New TTParticipantHeader(DEVICE_ID, False, False))
    End Sub
    ''' <summary>
    ''' The device-ID column can never be renamed; for other columns each participant's value is
    ''' copied from the old key to the new key so the data follows the column.
    ''' </summary>
    Public Sub RenameHeader(oldName As String, newName As String)
        Dim index As Integer = FindHeader(oldName)

        If oldName = DEVICE_ID Then Exit Sub

        ' An unknown oldName does nothing; newName is not checked against existing headers.
        If index > -1 Then
            _headers(index).Name = newName
            For Each oPart As TTParticipant In Me.Participants
                oPart.Header(newName) = oPart.Header(oldName)
            Next
        End If
    End Sub
    Public ReadOnly Property HeaderExists(headerKey As String) As Boolean
        Get
            Return (FindHeader(headerKey) <> -1)
        End Get
    End Property
    ''' <summary>
    ''' Adds source headers missing here, unions group choices, and turns a group header here back
    ''' into a plain one when the source has it as plain; a plain header here stays plain even if
    ''' the source has it as a group.
    ''' </summary>
    Public Sub MergeHeaders(oSource As TTParticipantList)
        'For every header in the source list
        For Each oSourceHeader As TTParticipantHeader In oSource._headers
            'get the corresponding header in This list (if it exists, null otherwise)
            Dim oHeader As TTParticipantHeader = Header(oSourceHeader.Name)

            'if header is null, make the header in This list from the same info as the
            'source list, if the header does exist, compare the member properties for
            'group classification and add options that are unique to the other (source) list
            If oHeader Is Nothing Then
                'there is no such header present in 'this' participantlist
                If oSourceHeader._group Then
                    'it is a group header, so create it and add choices
                    oHeader = AddGroupHeader(oSourceHeader.Name, oSourceHeader._team)
                    For Each choice As String In oSourceHeader._choices
                        oHeader.AddChoice(choice)
                    Next
                Else
                    Dim h As TTParticipantHeader = AddHeader(oSourceHeader.Name)
                    h.IsHidden = oSourceHeader.IsHidden
                    h.IsReadOnly = oSourceHeader.IsReadOnly
                End If
            ElseIf oSourceHeader._group AndAlso oHeader._group Then
                For Each choice As String In oSourceHeader._choices
                    oHeader.AddChoice(choice)
                Next
                ' A merge can switch the team flag on but never off.
                If Not oHeader._team Then oHeader._team = oSourceHeader._team
            ElseIf Not oSourceHeader._group And oHeader._group Then
                ' Demotion drops team status and every choice, so the header is saved afterwards
                ' as a "custom" column.
                oHeader._group = False
                oHeader._team = False
                oHeader._choices.Clear()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns Nothing when a header of that name already exists; otherwise copies name, group,
    ''' hidden, read-only, team and choices. Unlike AddHeader, the name is not normalized for e-mail
    ''' spellings.
    ''' </summary>
    Public Function CopyHeader(oSource As TTParticipantHeader) As TTParticipantHeader
        'if no header of that name, then add a copy of oSource
        Dim h As TTParticipantHeader
        If FindHeader(oSource.Name) = -1 Then
            'There is no header of that name so copy that definition
            h = New TTParticipantHeader(oSource.Name, oSource._group, False)
            h.IsHidden = oSource.IsHidden
            h.IsReadOnly = oSource.IsReadOnly
            If h._group Then
                ' The constructor is given False for its third argument, so team status is set
                ' here and only for group headers.
                h._team = oSource.Team
                For Each choice As String In oSource._choices
                    h.AddChoice(choice)
                Next
            End If
            If h.Name = DEVICE_ID Then
                _headers.Insert(0, h)
            Else
                _headers.Add(h)
            End If

            Return h
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Any casing of "email" or "e-mail" becomes EMAIL_HEADER, so "E-Mail" and "email" share one
    ''' column. Returns Nothing when the column exists; LoadHeader relies on that to fall back to
    ''' the existing header.
    ''' </summary>
    Public Function AddHeader(headerName As String) As TTParticipantHeader
        If String.Compare(headerName, EMAIL_HEADER, True) = 0 OrElse
                String.Compare(headerName, "e-mail", True) = 0 Then
            headerName = EMAIL_HEADER
        End If
        Dim h As TTParticipantHeader
        If FindHeader(headerName) = -1 Then
            h = New TTParticipantHeader(headerName, False, False)
            If headerName = DEVICE_ID Then
                _headers.Insert(0, h)
            Else
                _headers.Add(h)
            End If
            Return h
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The checked argument goes to the constructor's third parameter, which LoadHeaders passes as
    ''' True for "team" elements and MergeHeaders fills from the source's team flag. Always
    ''' appended, never placed at index 0.
    ''' </summary>
    Public Function AddGroupHeader(headerName As String, Optional checked As Boolean = False) As TTParticipantHeader
        Dim h As TTParticipantHeader
        If FindHeader(headerName) = -1 Then
            h = New TTParticipantHeader(headerName, True, checked)
            _headers.Add(h)
            Return h
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The device-ID column can never be removed; participants' stored values for a removed column
    ''' are left alone here.
    ''' </summary>
    Public Sub RemoveHeader(headerName As String)
        Dim index As Integer
        index = FindHeader(headerName)

        If headerName = DEVICE_ID Then Exit Sub

        If index > -1 Then
            _headers.RemoveAt(index)
        End If
    End Sub
    ''' <summary>
    ''' oldIndex must be a valid index, or the list indexer throws. newIndex is measured after
    ''' removal: with 4 headers, moving 1 to 3 leaves 3 items, 3 is not below 3, so it is appended
    ''' at index 3; moving 0 to 2 inserts at 2. The device-ID column can be moved off index 0 this
    ''' way.
    ''' </summary>
    Public Sub MoveHeader(oldIndex As Integer, newIndex As Integer)
        Dim h As TTParticipantHeader = _headers(oldIndex)
        If h Is Nothing Then Exit Sub
        _headers.RemoveAt(oldIndex)
        If newIndex >= 0 AndAlso newIndex < _headers.Count Then
            _headers.Insert(newIndex, h)
        Else
            _headers.Add(h)
        End If

    End Sub
    ''' <summary>
    ''' Only runs for a list not attached to a session. i advances only past kept entries; the loop
    ''' relies on Remove taking the participant out of _participants so the next one moves into slot
    ''' i.
    ''' </summary>
    Public Sub StripUnassignedParticipants()
        If _session IsNot Nothing Then Exit Sub
        Dim i = 0
        While i < _participants.Count
            If String.IsNullOrEmpty(_participants(i).ID) Then _participants(i).Remove() Else i += 1
        End While
    End Sub
    ''' <summary>
    ''' Deep copy by saving to an in-memory XML stream and loading it into a new list, so anything
    ''' Save does not write is lost, except Password, which is copied by hand below.
    ''' </summary>
    Public Function MakeCopy(keepAssignments As Boolean) As TTParticipantList
        Dim pl As New TTParticipantList
        Dim m As New IO.MemoryStream
        Dim x As XmlWriter = XmlWriter.Create(m)
        x.WriteStartDocument()
        Me.Save(x, "participantlist")
        x.WriteEndDocument()
        x.Close()
        m.Position = 0
        Dim r As XmlReader = XmlReader.Create(m)
        ' Two reads step past the XML declaration; Load(XmlReader) then scans forward to the
        ' participantlist element in any case.
        r.Read()
        r.Read()
        pl.Load(r)
        r.Close()
        m.Close()

        ' Assignments are dropped unless asked for, so the copy does not claim the original's
        ' devices and responders.
        If keepAssignments = False Then pl.ClearDeviceAssignments()

        If String.IsNullOrEmpty(Password) = False Then pl.Password = Password

        Return pl
    End Function
    ''' <summary>
    ''' Scans the stream for the participantlist element, skipping any other element with its whole
    ''' subtree through ReadOuterXml, and returns False if the stream ends first.
    ''' </summary>
    Public Function Load(sData As IO.Stream) As Boolean
        'open xml document
        Dim x As XmlReader = System.Xml.XmlReader.Create(sData)
        While x.Name <> "participantlist"
            If x.EOF Then Return False
            If x.NodeType = XmlNodeType.Element Then
                x.ReadOuterXml()
            Else
                x.Read()
            End If
        End While
        Return Load(x)
    End Function
    ''' <summary>
    ''' The reader stays on the header element; the caller reads its content afterwards with
    ''' ReadXMLString.
    ''' </summary>
    Private Sub LoadHeader(srData As XmlReader, headerName As String)
        ' A header that is already there, such as the device ID column, takes the attributes too.
        Dim oHeader As TTParticipantHeader = If(AddHeader(headerName), Header(headerName))
        If srData.HasAttributes Then
            Dim attr As String = srData.GetAttribute("readonly")
            ' CBool accepts the "true" that SaveHeader writes; attributes that are missing or
            ' empty leave the current setting.
            If String.IsNullOrEmpty(attr) = False Then oHeader.IsReadOnly = CBool(attr)
            attr = srData.GetAttribute("hidden")
            If String.IsNullOrEmpty(attr) = False Then oHeader.IsHidden = CBool(attr)
        End If
    End Sub
    ''' <summary>
    ''' When either flag is set, Save writes a reduced document: auto lists omit guid, LMS and name,
    ''' and anonymous lists write only the version and the flag.
    ''' </summary>
    Friend _autoList As Boolean
    Friend _anonymousList As Boolean
    ''' <summary>
    ''' Skips forward to sNodeName, returns False for an empty element, and otherwise reads child
    ''' elements until the matching end tag. Headers are merged into the current ones rather than
    ''' replacing them.
    ''' </summary>
    Public Function Load(srData As XmlReader, Optional sNodeName As String = "participantlist") As Boolean
        Dim sElement As String
        ' Only _autoList is reset here; _anonymousList keeps its earlier value unless the file
        ' sets it.
        _autoList = False
        Call SetCultureInfo()
        'move to the correct section in the reader
        While srData.Name <> sNodeName
            srData.Read()
        End While

        If srData.IsEmptyElement = True Then
            srData.Read()
            Call RestoreCultureInfo()
            Return False
        End If
        ' A file without a guid element leaves GUID empty rather than keeping the one New
        ' generated.
        GUID = Guid.Empty 'start out with no guid (will be read in in file)

        'go on to the next element
        srData.Read()

        ' Each handler must leave the reader past its own node; anything unrecognised goes to
        ' DestroyUnknownNode, and whitespace is skipped between children.
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = sNodeName)
            'Read Each of the possible sub nodes
            sElement = srData.Name
            Select Case sElement
                Case "ttxmlversion" : OriginalVersion = ReadXMLString(srData)

                ' Reading "auto" or "anonymous" clears any guid read before it.
                Case "auto" : _autoList = ReadXMLBoolean(srData) : GUID = Guid.Empty
                Case "anonymous"
                    _anonymousList = ReadXMLBoolean(srData)
                    GUID = Guid.Empty
                Case "guid" : Dim sGuid As String = ReadXMLString(srData)
                    If sGuid <> String.Empty Then GUID = New Guid(sGuid)
                Case "name" : Name = ReadXMLString(srData)
                Case "created" : CreationDate = ReadXMLDate(srData)
                Case "modified" : ModifiedDate = ReadXMLDate(srData)

                Case "headers" : LoadHeaders(srData)

                Case "lmssource" : LMSSource = ReadXMLString(srData)
                Case "lmsurl" : _lmsurl = ReadXMLString(srData)

                Case "participants" : LoadParticipants(srData)
                Case Else
                    DestroyUnknownNode(srData)
            End Select
            EatWhiteSpace(srData)
        End While
        'end of this element
        srData.Read()

        Call RestoreCultureInfo()

        ' Checked after culture is restored: a list with no name that is neither auto nor
        ' anonymous is rejected with an exception instead of returning False.
        If Name Is Nothing AndAlso _autoList = False AndAlso Me._anonymousList = False Then Throw New Exception(My.Resources.Localization.FileNotSupported)

        Return True
    End Function
    ''' <summary>
    ''' Standard columns are registered with their attributes and then their (empty) content is
    ''' consumed; "custom" adds a plain column from its text; "group" and "team" hold a name
    ''' followed by option elements.
    ''' </summary>
    Private Sub LoadHeaders(srData As XmlReader)
        If srData.IsEmptyElement = True Then
            srData.Read()
            Exit Sub
        End If
        Dim sElement As String
        'go on to the next element
        srData.Read()
        EatWhiteSpace(srData)
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "headers")
            'Read Each of the possible sub nodes
            sElement = srData.Name
            Select Case sElement
                Case FIRST_NAME
                    LoadHeader(srData, FIRST_NAME)
                    ReadXMLString(srData)
                Case LAST_NAME
                    LoadHeader(srData, LAST_NAME)
                    ReadXMLString(srData)
                Case DEVICE_ID
                    LoadHeader(srData, DEVICE_ID)
                    ReadXMLString(srData)
                Case EMAIL_HEADER
                    LoadHeader(srData, EMAIL_HEADER)
                    ReadXMLString(srData)
                Case VOTING_WEIGHT
                    LoadHeader(srData, VOTING_WEIGHT)
                    ReadXMLString(srData)
                Case INITIAL_POINTS
                    LoadHeader(srData, INITIAL_POINTS)
                    ReadXMLString(srData)
                Case USER_ID
                    LoadHeader(srData, USER_ID)
                    ReadXMLString(srData)
                Case LORVONIA_ID
                    LoadHeader(srData, LORVONIA_ID)
                    ReadXMLString(srData)
                Case LMS_ID
                    LoadHeader(srData, LMS_ID)
                    ReadXMLString(srData)
                Case LMS_USERNAME
                    LoadHeader(srData, LMS_USERNAME)
                    ReadXMLString(srData)
                Case ACTIVE_LICENSE
                    LoadHeader(srData, ACTIVE_LICENSE)
                    ReadXMLString(srData)
                Case EXPIRATION
                    LoadHeader(srData, EXPIRATION)
                    ReadXMLString(srData)
                ' AddHeader normalizes e-mail spellings and ignores names that already exist.
                Case "custom" : AddHeader(ReadXMLString(srData))

                Case "group"
                    'make a custom header and add the options...
                    Dim h As TTParticipantHeader = Nothing
                    srData.Read()
                    While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "group")
                        'Read Each of the possible sub nodes
                        Select Case srData.Name
                            Case "name"
                                ' h is set only here, so a group's name element has to come before
                                ' its options, which is the order SaveDemoHeader writes.
                                h = AddGroupHeader(ReadXMLString(srData))
                            Case "options"
                                ' Both the <options> start tag and its end tag land here, and each
                                ' Read simply steps over it, so option elements are handled as if
                                ' they were direct children.
                                srData.Read()
                            Case "option"
                                h.AddChoice(ReadXMLString(srData))
                            Case Else : DestroyUnknownNode(srData)
                        End Select
                        EatWhiteSpace(srData)
                    End While
                    ' Consumes the group's end tag before the outer loop continues.
                    srData.Read()
                Case "team"
                    'Make a custom header and add the options and include in the 
                    'group by types
                    Dim h As TTParticipantHeader = Nothing
                    srData.Read()
                    While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "team")
                        'Read Each of the possible sub nodes
                        Select Case srData.Name
                            Case "name"
                                ' Identical to the group branch except that the header is created
                                ' with team status.
                                h = AddGroupHeader(ReadXMLString(srData), True)
                            Case "options"
                                srData.Read()
                            Case "option"
                                h.AddChoice(ReadXMLString(srData))
                            Case Else : DestroyUnknownNode(srData)
                        End Select
                        EatWhiteSpace(srData)
                    End While
                    srData.Read()
                Case Else : DestroyUnknownNode(srData)
            End Select
            EatWhiteSpace(srData)
        End While
        'end of this element
        srData.Read()
    End Sub
    ''' <summary>
    ''' Creates each participant with the event-raising AddParticipant() and then hands the reader
    ''' to that participant's Load; the lookup tables are filled by the participant code, not here.
    ''' </summary>
    Private Sub LoadParticipants(srData As XmlReader)
        If srData.IsEmptyElement = True Then
            srData.Read()
            Exit Sub
        End If

        'go on to the next element
        srData.Read()
        EatWhiteSpace(srData)
        While Not (srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "participants")
            If (srData.NodeType = XmlNodeType.Element AndAlso srData.Name = "participant") Then
                Dim oPart As TTParticipant = AddParticipant()
                oPart.Load(srData)
            End If
            EatWhiteSpace(srData)
        End While
        'end of this element
        srData.Read()

    End Sub
    ''' <summary>
    ''' Writes the same layout that the group and team branches of LoadHeaders read back: a name,
    ''' then one option node per choice, wrapped in options.
    ''' </summary>
    Private Sub SaveDemoHeader(xWriter As XmlWriter, oHeader As TTParticipantHeader)
        If oHeader.Team Then
            xWriter.WriteStartElement("team")
        Else
            xWriter.WriteStartElement("group")
        End If
        SimpleNode(xWriter, "name", oHeader.Name)
        xWriter.WriteStartElement("options")
        For i As Integer = 0 To oHeader.ChoiceCount - 1
            SimpleNode(xWriter, "option", oHeader(i))
        Next
        xWriter.WriteEndElement 'options
        xWriter.WriteEndElement
    End Sub
    ''' <summary>
    ''' Writes an empty element named after the header, with readonly or hidden attributes only when
    ''' they are true, matching what LoadHeader reads.
    ''' </summary>
    Private Sub SaveHeader(ByRef xWriter As XmlWriter, header As TTParticipantHeader)

        xWriter.WriteStartElement(header.Name)
        If header.IsReadOnly Then WriteAttribute(xWriter, "readonly", "true")
        If header.IsHidden Then WriteAttribute(xWriter, "hidden", "true")
        xWriter.WriteEndElement()

    End Sub
    ''' <summary>
    ''' Walks headers in list order, so the reloaded order matches. Standard columns carry their
    ''' hidden and read-only attributes; other columns are written as team, group or custom, and
    ''' those flags are not written for them.
    ''' </summary>
    Private Sub SaveHeaders(xWriter As XmlWriter)
        xWriter.WriteStartElement("headers")

        For Each oHeader As TTParticipantHeader In Headers
            Select Case oHeader.Name
                Case FIRST_NAME
                    SaveHeader(xWriter, oHeader)
                Case LAST_NAME
                    SaveHeader(xWriter, oHeader)
                Case USER_ID
                    SaveHeader(xWriter, oHeader)
                Case EMAIL_HEADER
                    SaveHeader(xWriter, oHeader)
                Case VOTING_WEIGHT
                    SaveHeader(xWriter, oHeader)
                Case INITIAL_POINTS
                    SaveHeader(xWriter, oHeader)
                Case DEVICE_ID
                    SaveHeader(xWriter, oHeader)
                Case LORVONIA_ID
                    SaveHeader(xWriter, oHeader)
                Case LMS_ID
                    SaveHeader(xWriter, oHeader)
                Case LMS_USERNAME
                    SaveHeader(xWriter, oHeader)
                Case ACTIVE_LICENSE
                    SaveHeader(xWriter, oHeader)
                Case EXPIRATION
                    SaveHeader(xWriter, oHeader)
                Case Else
                    ' Team is tested first; both branches reach SaveDemoHeader, which picks the
                    ' element name from Team itself.
                    If oHeader.Team Then
                        SaveDemoHeader(xWriter, oHeader)
                    ElseIf oHeader.Group Then
                        SaveDemoHeader(xWriter, oHeader)
                    Else
                        SimpleNode(xWriter, "custom", oHeader.Name)
                    End If
            End Select
        Next
        xWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' For each participant writes ID, assigned device and device list, then one node per header in
    ''' header order. This runs inside Save, between SetCultureInfo and RestoreCultureInfo, so CStr
    ''' and the date writer format under whatever culture that sets.
    ''' </summary>
    Private Sub SaveParticipants(xWriter As XmlWriter)
        xWriter.WriteStartElement("participants")

        For Each oPart As TTParticipant In Participants
            xWriter.WriteStartElement("participant")
            ConditionalNode(xWriter, "participantid", oPart.ID)
            ConditionalNode(xWriter, "assigneddevice", oPart._assignedDeviceID)
            If oPart._deviceIDs.Count > 0 Then
                xWriter.WriteStartElement("devices")
                For Each dev As String In oPart._deviceIDs
                    SimpleNode(xWriter, "device", dev)
                Next
                xWriter.WriteEndElement()
            End If
            For Each oHeader As TTParticipantHeader In Headers
                Select Case oHeader.Name
                    Case FIRST_NAME : ConditionalNode(xWriter, FIRST_NAME, oPart.FirstName)
                    Case LAST_NAME : ConditionalNode(xWriter, LAST_NAME, oPart.LastName)
                    Case USER_ID : ConditionalNode(xWriter, USER_ID, oPart.Userinfo)
                    ' Voting weight and initial points are always written, even for participants
                    ' with no other data.
                    Case VOTING_WEIGHT : SimpleNode(xWriter, VOTING_WEIGHT, CStr(oPart.VotingWeight))
                    Case INITIAL_POINTS : SimpleNode(xWriter, INITIAL_POINTS, CStr(oPart.InitialPoints))
                    Case DEVICE_ID '//don't save non-unique data for devices.
                    Case LORVONIA_ID : SimpleNode(xWriter, oHeader.Name, oPart.Header(oHeader.Name))
                    Case LMS_ID : SimpleNode(xWriter, oHeader.Name, oPart.Header(oHeader.Name))
                    Case LMS_USERNAME : SimpleNode(xWriter, oHeader.Name, oPart.Header(oHeader.Name))
                    Case EXPIRATION
                        ' Expiration is written only when a value is present, so a missing element
                        ' later means "no value".
                        If oPart._expiration.HasValue Then SimpleNode(xWriter, oHeader.Name, WriteXMLDate(oPart._expiration.GetValueOrDefault())) 'Don't clog file up with data we may not ever have...
                    Case ACTIVE_LICENSE : SimpleNode(xWriter, oHeader.Name, CStr(oPart.IsParticipantLicensed))

                    Case EMAIL_HEADER
                        SimpleNode(xWriter, EMAIL_HEADER, oPart.Email)
                    Case Else
                        ' Participants with no value, or an empty value, for a custom, group or
                        ' team column get no node at all for it.
                        If oPart.Header(oHeader.Name) Is Nothing Then Continue For
                        If oPart.Header(oHeader.Name) = String.Empty Then Continue For
                        Dim sNode = "custom"
                        If oHeader.Team Then
                            sNode = "team"
                        ElseIf oHeader.Group Then
                            sNode = "group"
                        End If

                        ' Non-standard values are wrapped as id plus text, because the header name
                        ' may not be a usable element name.
                        xWriter.WriteStartElement(sNode)
                        SimpleNode(xWriter, "id", oHeader.Name)
                        SimpleNode(xWriter, "text", oPart.Header(oHeader.Name))
                        xWriter.WriteEndElement()
                End Select
            Next
            xWriter.WriteEndElement()
        Next
        xWriter.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Element order: version, then the auto flag or guid, LMS source, LMS URL and name, then
    ''' dates, headers and participants. An anonymous list writes only the version and the flag and
    ''' returns early. As a template, a non-empty GUID is written as Guid.Empty.
    ''' </summary>
    Public Sub Save(ByRef xWriter As XmlWriter, Optional sNodeName As String = "participantlist", Optional bSaveAsTemplate As Boolean = False)
        Call SetCultureInfo()
        xWriter.WriteStartElement(sNodeName)

        SimpleNode(xWriter, "ttxmlversion", TTSession.XMLVersion)
        If _autoList Then
            ' For auto lists the guid, LMS fields and name are skipped, which Load accepts because
            ' of the auto flag.
            ConditionalNode(xWriter, "auto", _autoList)
        Else
            If Me._anonymousList Then
                ConditionalNode(xWriter, "anonymous", Me._anonymousList)
                xWriter.WriteEndElement()
                Call RestoreCultureInfo()
                Exit Sub
            End If
            If Me._GUID <> Guid.Empty Then
                If bSaveAsTemplate = False Then
                    SimpleNode(xWriter, "guid", ShowGUID(_GUID))
                Else : SimpleNode(xWriter, "guid", ShowGUID(Guid.Empty))
                End If
            End If
            ConditionalNode(xWriter, "lmssource", _LMSSource)
            ConditionalNode(xWriter, "lmsurl", _lmsurl)

            SimpleNode(xWriter, "name", _Name)

        End If

        SimpleNode(xWriter, "created", WriteXMLDate(_CreationDate))
        SimpleNode(xWriter, "modified", WriteXMLDate(_ModifiedDate))

        SaveHeaders(xWriter)
        SaveParticipants(xWriter)
        xWriter.WriteEndElement()
        Call RestoreCultureInfo()
    End Sub

    ''' <summary>
    ''' GUID is newly generated in New, but Load resets it to Empty before reading, so a loaded list
    ''' has only the guid stored in its file.
    ''' </summary>
    Property GUID() As Guid
    Property Name() As String
    Public LongName As String
    Property LMSSource() As String
    Property CreationDate() As Date
    Property ModifiedDate() As Date
    Property OriginalVersion() As String
    ''' <summary>
    ''' Neither EnforceParticipantList nor Password is written by Save; MakeCopy carries Password
    ''' across by hand.
    ''' </summary>
    Property EnforceParticipantList() As Boolean
    Property Password() As String

    ''' <summary>
    ''' VB events can only be raised from this class, so the Friend RaiseEvent... helpers below let
    ''' other classes in the assembly fire them.
    ''' </summary>
    Public Event AddedParticipant(oPart As TTParticipant)
    Public Event ParticipantInfoChanged(oPart As TTParticipant)
    Public Event RemovedParticipant(participant As TTParticipant)

    ''' <summary>
    ''' For every device ID claimed by several participants, records the claimants, strips that
    ''' device from each one's _deviceIDs, and then empties the table, which makes IsValid True. The
    ''' returned lists are the same list objects that were in the table, keyed and sorted by device
    ''' ID.
    ''' </summary>
    Public Function RemoveDuplicateDeviceRegistrations() As SortedList(Of String, List(Of TTParticipant))
        Dim lstBadRegs = New SortedList(Of String, List(Of TTParticipant))
        For Each strDeviceId As String In _multiParticipantLookup.Keys
            lstBadRegs.Add(strDeviceId, _multiParticipantLookup(strDeviceId))
            For Each oPart As TTParticipant In _multiParticipantLookup(strDeviceId)
                If oPart._deviceIDs.Contains(strDeviceId) Then oPart._deviceIDs.Remove(strDeviceId)
            Next
        Next
        _multiParticipantLookup.Clear()

        Return lstBadRegs
    End Function

    ''' <summary>
    ''' Calls Unregister with this device on every participant not assigned to it, so only its
    ''' assigned participant, if any, keeps it.
    ''' </summary>
    Public Sub RemoveRegistrationsForDevice(newDeviceId As String)
        For Each oPart As TTParticipant In Me.Participants
            If oPart.AssignedDeviceID <> newDeviceId Then oPart.Unregister(newDeviceId)
        Next
    End Sub

    ''' <summary>
    ''' Every new list starts with a fresh GUID, no name, current dates and a device-ID column at
    ''' index 0.
    ''' </summary>
    Public Sub New()
        GUID = Guid.NewGuid
        Name = Nothing
        LMSSource = String.Empty
        CreationDate = Now()
        ModifiedDate = Now()
        OriginalVersion = DEFAULT_ORIGINAL_VERSION

        EnforceParticipantList = False
        Password = ""
        NextAnonymousIndex = 1
        _autoList = False
        _anonymousList = False
        _lmsurl = Nothing
        _onThefly = False
        AddHeader(DEVICE_ID)
    End Sub
    ''' <summary>
    ''' Set to True by AddParticipant(responder) and otherwise only reset by New.
    ''' </summary>
    Private _onThefly As Boolean
    Public ReadOnly Property OnTheFly() As Boolean
        Get
            Return _onThefly
        End Get
    End Property
    ''' <summary>
    ''' Maps a device ID to its single owner; a device ID shared by several participants is kept in
    ''' _multiParticipantLookup instead, and code here checks this table first.
    ''' </summary>
    Friend _participantDeviceLookup As New Dictionary(Of String, TTParticipant)
    Friend _participants As New List(Of TTParticipant)
    Public ReadOnly Property Participants() As IEnumerable(Of TTParticipant)
        Get
            Return _participants
        End Get
    End Property


    Public ReadOnly Property Participants(index As Integer) As TTParticipant
        Get
            If index >= 0 AndAlso index < _participants.Count Then
                Return _participants(index)
            Else : Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The ID is passed through LTrimZeros before lookup, so keys must be stored in that same form.
    ''' </summary>
    Public ReadOnly Property Participants(deviceID As String) As TTParticipant
        Get
            deviceID = LTrimZeros(deviceID)
            If deviceID Is Nothing Then
                Return Nothing
            ElseIf _participantDeviceLookup.ContainsKey(deviceID) _
                Then
                Return _participantDeviceLookup(deviceID)
            Else : Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return _participants.Count
        End Get
    End Property
    ''' <summary>
    ''' _userIdLookup is keyed by upper-cased user ID and keeps a list, because several participants
    ''' may share one ID.
    ''' </summary>
    Friend _participantIDLookup As New Dictionary(Of String, TTParticipant)
    Friend _existingDeviceIDCounts As New Dictionary(Of String, Integer)
    Friend _multiParticipantLookup As New Dictionary(Of String, List(Of TTParticipant))
    Friend _userIdLookup As New SortedList(Of String, List(Of TTParticipant))

    ''' <summary>
    ''' Rebuilt on every read of Demographics or Demographic; never saved.
    ''' </summary>
    Private ReadOnly _demographics As New List(Of TTDemographic)
    Friend _session As TTSession = Nothing

    ''' <summary>
    ''' Any non-empty LMS URL makes the list count as locked.
    ''' </summary>
    Public ReadOnly Property IsLocked() As Boolean
        Get
            Return Not String.IsNullOrEmpty(_lmsurl)
        End Get
    End Property
    Public Property LmsUrl() As String
        Get
            Return _lmsurl
        End Get
        Set(value As String)
            _lmsurl = value
        End Set
    End Property
    Private _lmsurl As String
    ''' <summary>
    ''' A list stays invalid while any device ID is claimed by more than one participant;
    ''' RemoveDuplicateDeviceRegistrations clears that state.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            If _multiParticipantLookup.Count > 0 Then Return False
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Exact dictionary lookup; a Nothing ID makes ContainsKey throw rather than return Nothing.
    ''' </summary>
    Public Function FindParticipantByID(sID As String) As TTParticipant
        If _participantIDLookup.ContainsKey(sID) Then
            Return _participantIDLookup(sID)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Drops only the responder and assigned device; each participant's device list and the lookup
    ''' tables are left as they are.
    ''' </summary>
    Public Sub ClearDeviceAssignments()
        For Each oPart As TTParticipant In _participants
            oPart._responder = Nothing
            oPart._assignedDeviceID = Nothing
        Next
    End Sub
    ''' <summary>
    ''' The key is upper-cased to match how _userIdLookup is keyed; a user ID shared by two or more
    ''' participants is treated as no match.
    ''' </summary>
    Public Function FindParticipantByUserID(sUserID As String) As TTParticipant
        If _userIdLookup.ContainsKey(UCase(sUserID)) Then
            Dim oList As List(Of TTParticipant) = _userIdLookup(UCase(sUserID))
            If oList.Count = 1 Then
                Return oList(0)
            Else : Return Nothing
            End If
        Else : Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns a participant only if exactly one has this display name: two called "Pat Lee" give
    ''' Nothing, and none gives Nothing too.
    ''' </summary>
    Public Function FindParticipantByDisplayName(sDisplayName As String) As TTParticipant
        Dim oPart As TTParticipant
        Dim bFound As Boolean = False
        Dim result As TTParticipant = Nothing
        For Each oPart In Me._participants
            If oPart.DisplayName = sDisplayName Then
                If Not bFound Then
                    bFound = True
                    result = oPart
                Else
                    'found more than one, don't want to check to duplicate names
                    Return Nothing
                End If
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Same rule as the display-name search: one match returns it, zero or several return Nothing.
    ''' </summary>
    Public Function FindParticipantByEmail(email As String) As TTParticipant
        Dim oPart As TTParticipant
        Dim bFound As Boolean = False
        Dim result As TTParticipant = Nothing
        For Each oPart In Me._participants
            If oPart.Email = email Then
                If Not bFound Then
                    bFound = True
                    result = oPart
                Else
                    'found more than one, don't want to check to duplicate names
                    Return Nothing
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' For each device of oPart other than its assigned one, removes oPart from whichever lookup
    ''' holds that device: from the single table only when oPart is the owner there, and from a
    ''' shared list, dropping the entry once the list is empty. oPart's own device list is
    ''' unchanged.
    ''' </summary>
    Friend Sub DisassociateFromAllButAssignedDeviceID(oPart As TTParticipant)
        If oPart._deviceIDs.Count <= 0 Then Exit Sub

        For Each devID As String In oPart._deviceIDs
            If oPart._assignedDeviceID <> devID Then
                If _participantDeviceLookup.ContainsKey(devID) Then
                    If _participantDeviceLookup(devID) Is oPart Then _participantDeviceLookup.Remove(devID)
                ElseIf _multiParticipantLookup.ContainsKey(devID) Then
                    Dim oPartsList = _multiParticipantLookup(devID)
                    If oPartsList IsNot Nothing Then
                        If oPartsList.Contains(oPart) Then
                            oPartsList.Remove(oPart)
                            If oPartsList.Count = 0 Then _multiParticipantLookup.Remove(devID)
                        End If
                    End If
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Matching order: an already-mapped device reuses its owner; a shared device with user data
    ''' goes to the claimant whose Userinfo equals the responder's user ID; a user ID matching
    ''' exactly one unassigned participant reuses that participant. Otherwise a new participant with
    ''' an empty ID is created and keyed by the raw device ID, which is not passed through
    ''' LTrimZeros here.
    ''' </summary>
    Public Function AddParticipant(responder As TTResponder, Optional ignoreMatching As Boolean = False) As TTParticipant
        _onThefly = True

        'Add the participant by associating them with a responder.
        'At this stage we should be ok to assume that a participant doesn't exist
        'for the responder in the participant list.
        If _session IsNot Nothing Then
            ' The session's responder table is keyed by the upper-cased device ID.
            If Not _session._responders.ContainsKey(UCase(responder.DeviceID)) Then _session._responders.Add(UCase(responder.DeviceID), responder)
        End If

        'Check to see if this responder matches another device already existing without having to add one.
        If ignoreMatching = False Then
            If _participantDeviceLookup.ContainsKey(responder.DeviceID) _
                Then
                Dim participantexisting = _participantDeviceLookup(responder.DeviceID)
                participantexisting.SetResponder(responder, False)
                DisassociateFromAllButAssignedDeviceID(participantexisting)
                Return participantexisting
            ElseIf _multiParticipantLookup.ContainsKey(responder.DeviceID) AndAlso responder._userData IsNot Nothing Then
                Dim partsList = _multiParticipantLookup(responder.DeviceID)
                For i = 0 To partsList.Count - 1
                    Dim participantexisting = partsList(i)
                    If participantexisting.Userinfo = responder._userData.UserId Then
                        participantexisting.SetResponder(responder, False)
                        ' The device moves from the shared table to the single-owner table, and
                        ' the winner's other device claims are released.
                        _multiParticipantLookup.Remove(responder.DeviceID)
                        _participantDeviceLookup.Add(responder.DeviceID, participantexisting)
                        DisassociateFromAllButAssignedDeviceID(participantexisting)
                        Return participantexisting
                    End If
                Next
            ElseIf responder.UserID <> String.Empty AndAlso
                    FindParticipantByUserID(responder.UserID) IsNot Nothing Then
                Dim participantexisting = FindParticipantByUserID(responder._userData.UserId)
                If participantexisting.AssignedDeviceID = String.Empty Then
                    'only if the existing participant isn't assigned to a device.
                    participantexisting.SetResponder(responder, False)
                    ' This Add cannot collide: a device ID already in the lookup was handled by
                    ' the first branch.
                    _participantDeviceLookup.Add(responder.DeviceID, participantexisting)
                    DisassociateFromAllButAssignedDeviceID(participantexisting)
                    Return participantexisting
                End If
            End If
        End If

        Dim participant = New TTParticipant(Me)
        ' An empty ID marks the participant as unassigned; StripUnassignedParticipants removes
        ' such participants from lists without a session.
        participant.ID = String.Empty 'So it really doesn't have an ID yet.

        _participants.Add(participant)
        ' With ignoreMatching True, a device ID already in the lookup makes this Add throw, so
        ' callers must only pass devices that have no entry yet.
        _participantDeviceLookup.Add(responder.DeviceID, participant)

        participant.SetResponder(responder, ignoreMatching)

        responder.UpdateParticipantInfo(ignoreMatching)

        RaiseEvent AddedParticipant(participant)

        Return participant
    End Function
    ''' <summary>
    ''' Creates a blank participant without touching any lookup; LoadParticipants uses it before
    ''' filling the participant from XML.
    ''' </summary>
    Public Function AddParticipant() As TTParticipant
        Dim oPart As New TTParticipant(Me)
        _participants.Add(oPart)
        RaiseEvent AddedParticipant(oPart)
        Return oPart
    End Function
    ''' <summary>
    ''' position must be from 0 to Count, or List.Insert throws.
    ''' </summary>
    Public Function InsertParticipant(ByVal position As Integer) As TTParticipant
        Dim oPart As New TTParticipant(Me)
        _participants.Insert(position, oPart)
        RaiseEvent AddedParticipant(oPart)
        Return oPart
    End Function
    ''' <summary>
    ''' A known device raises ParticipantInfoChanged on the session, if there is one, and returns
    ''' True; an unknown device is allowed only when there is no session or the session accepts new
    ''' devices.
    ''' </summary>
    Public Function CanAddParticipant(ByVal deviceID As String) As Boolean
        deviceID = LTrimZeros(deviceID)

        If _participantDeviceLookup.ContainsKey(deviceID) Then
            Dim part As TTParticipant = _participantDeviceLookup(deviceID)
            _session?.RaiseParticipantInfoChanged(part)
            Return True
        End If

        If _session Is Nothing OrElse _session.AcceptNewDevices = True Then Return True

        Return False
    End Function
    ''' <summary>
    ''' Unlike CanAddParticipant, this uses _session directly, so the list must be attached to a
    ''' session. A new participant gets the device as both registered and assigned, a new GUID as
    ''' its ID, and a device count of 1.
    ''' </summary>
    Public Function CheckAddParticipant(ByVal deviceID As String) As TTParticipant
        deviceID = LTrimZeros(deviceID)

        If _participantDeviceLookup.ContainsKey(deviceID) Then
            Dim part As TTParticipant = _participantDeviceLookup(deviceID)
            _session.RaiseParticipantInfoChanged(part)
            Return _participantDeviceLookup(deviceID)
        ElseIf _session.AcceptNewDevices = True Then
            Dim oPart As New TTParticipant(Me)
            oPart.Devices.Add(deviceID)
            oPart.AssignDeviceID(deviceID)

            oPart.ID = ShowGUID(System.Guid.NewGuid)

            _participants.Add(oPart)
            _existingDeviceIDCounts.Add(deviceID, 1)

            RaiseEventParticipantAdded(oPart)

            _session.RaiseParticipantInfoChanged(oPart)


            Return oPart
        Else
            Return Nothing
        End If
    End Function
    Friend Sub RaiseEventParticipantAdded(oParticipant As TTParticipant)
        RaiseEvent AddedParticipant(oParticipant)
    End Sub
    Friend Sub RaiseEventParticipantInfoChanged(participant As TTParticipant)
        RaiseEvent ParticipantInfoChanged(participant)
    End Sub
    Friend Sub RaiseEventRemovedParticipant(participant As TTParticipant)
        RaiseEvent RemovedParticipant(participant)
    End Sub
    ''' <summary>
    ''' Empties participants, every lookup and all headers, including the device-ID column that
    ''' ClearHeaders keeps. No RemovedParticipant events are raised.
    ''' </summary>
    Public Sub Clear()
        _participants.Clear()
        _participantIDLookup.Clear()
        _participantDeviceLookup.Clear()
        _multiParticipantLookup.Clear()
        _userIdLookup.Clear()
        _existingDeviceIDCounts.Clear()
        _headers.Clear()
    End Sub
    ''' <summary>
    ''' True if any header is a group, or if an attached session has a question with
    ''' GroupAssignment; headers are checked first, so no session is needed for them.
    ''' </summary>
    Public ReadOnly Property HasDemographics() As Boolean
        Get
            For i = 0 To _headers.Count - 1
                If _headers(i).Group Then Return True
            Next
            If _session Is Nothing Then Return False
            For i = 0 To _session.QuestionCount - 1
                If _session.Question(i).GroupAssignment Then Return True
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Header-based demographics come first, in header order, then question-based ones in question
    ''' order; the final True marks the question form.
    ''' </summary>
    Private Sub RefreshDemographicData()
        _demographics.Clear()
        ' create the table
        For i = 0 To _headers.Count - 1
            If _headers(i).Group Then
                _demographics.Add(TTDemographic.MakeDemographic(_participants, _headers(i)))
            End If
        Next
        If _session IsNot Nothing Then
            For i = 0 To _session.QuestionCount - 1
                If _session.Question(i).GroupAssignment Then
                    _demographics.Add(TTDemographic.MakeDemographic(_participants, _session.Question(i), True))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the same list object each time after refilling it, so a reference kept from an
    ''' earlier call is cleared and refilled too.
    ''' </summary>
    Public ReadOnly Property Demographics() As List(Of TTDemographic)
        Get
            RefreshDemographicData()
            Return _demographics
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds first, then returns the first demographic whose name matches exactly, or Nothing.
    ''' </summary>
    Public ReadOnly Property Demographic(sName As String) As TTDemographic
        Get
            RefreshDemographicData()
            For i = 0 To _demographics.Count - 1
                If _demographics(i).Name = sName Then Return _demographics(i)
            Next

            Return Nothing

        End Get
    End Property


    ''' <summary>
    ''' Starts at 1 in New and is not saved or loaded with the list.
    ''' </summary>
    Friend NextAnonymousIndex As Integer
End Class
