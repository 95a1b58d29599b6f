' Keeps the stored record of one session: descriptive fields, LMS and question-list name/value
' pairs, scoring settings, and the grade entries that link participants and response devices to
' results. Grade entries sit in a list that also holds device-only entries, plus two sorted
' lookups keyed by participant ID and by device ID; the assign, unassign, remove and Update
' methods keep these three in step. Update rebuilds the entries from a live TTSession, and Save
' and Load write and read one XML layout with the culture switched through PublicMethods. Changes
' call MakeDirty, and Load always ends clean.
Imports System.Xml

Public Class TTSessionMetaData

  Public Property RepositoryGUID As Guid = Guid.NewGuid()
  Public Property Name As String = String.Empty
  Public Property Description As String = String.Empty
  ''' <summary>
  ''' Set to the local time when the object is built; Load and Update overwrite it.
  ''' </summary>
  Public Property DateCreated As DateTime = Now
  Public Property CourseID As Guid = Guid.Empty

  Private _isExcluded As Boolean = False

  Protected _isManual As Boolean = False
  Private _isDirty As Boolean = False
  Private _isOverriden As Boolean = False

  'LMS Properties associated with this driving session.
  ' Legacy implementation allowed up to 3 columns (2,3,4).
  ' This has been updated so that any LMS value is possible.
  'The id is the property name, and the string is the value from the LMS.
  Private _lmsProperties As SortedList(Of String, String) = New SortedList(Of String, String)

  ''' <summary>
  ''' Holds question-list settings as name/value pairs. Save writes each key as its own element
  ''' name, so keys must be valid XML names.
  ''' </summary>
  Private _questionListSource As New SortedList(Of String, String) 'Double sorted list. Name value pairs.
  Public Property IsReadOnly As Boolean = False

  ''' <summary>
  ''' These events are Shared, so every instance raises them to the same handlers; the session GUID
  ''' argument is how a handler tells sessions apart.
  ''' </summary>
  Public Shared Event UploadStatusChanged(ByVal session As TTSessionMetaData)

  'Raise Events so that grade entries reload, update UI etc
  Public Shared Event MassChangeStart(ByVal sessionId As Guid)
  Public Shared Event MassChangeEnd(ByVal sessionId As Guid)

  Public Sub RaiseMassChangeStart()
    RaiseEvent MassChangeStart(RepositoryGUID)
  End Sub
  Public Sub RaiseMassChangeEnd()
    RaiseEvent MassChangeEnd(RepositoryGUID)
  End Sub

  ''' <summary>
  ''' Reading a missing key gives an empty string rather than an error, and writing a missing key
  ''' adds it.
  ''' </summary>
  Default Public Property QuestionListSource(ByVal [field] As String) As String
    Get
      If _questionListSource.ContainsKey([field]) Then Return _questionListSource(field) Else Return ""
    End Get
    Set(ByVal Value As String)
      If _questionListSource.ContainsKey([field]) Then _questionListSource([field]) = Value Else _questionListSource.Add([field], Value)
    End Set
  End Property

  Friend _tags As List(Of String) = New List(Of String)

  Public Property SessionType As TTSessionType = TTSessionType.Manual
  Public Property QuestionListGUID As Guid = Guid.Empty
  Public Property QuestionCount As Integer = 0

  ''' <summary>
  ''' Returns the live list itself, so callers who change tags do not mark the session dirty.
  ''' </summary>
  Public ReadOnly Property Tags As List(Of String)
    Get
      Return _tags
    End Get
  End Property

  Public ReadOnly Property IsOverriden As Boolean
    Get
      Return _isOverriden
    End Get
  End Property

  Public ReadOnly Property IsManual As Boolean
    Get
      Return _isManual
    End Get
  End Property

  ''' <summary>
  ''' Counts entries in the full list, unassigned ones included, whose device is set. VB treats a
  ''' Nothing device as equal to String.Empty, so such entries are not counted.
  ''' </summary>
  Public ReadOnly Property ResponderCount As Integer
    Get
      Dim iControl As Integer = 0

      For n As Integer = 0 To _gradeEntries.Count - 1
        If _gradeEntries(n).AssignedDevice <> String.Empty Then iControl += 1
      Next

      Return iControl
    End Get
  End Property

  Public Property IsExcluded As Boolean
    Get
      Return _isExcluded
    End Get
    Set(ByVal value As Boolean)
      _isExcluded = value
      MakeDirty()
    End Set
  End Property

  Public ReadOnly Property IsDirty As Boolean
    Get
      Return _isDirty
    End Get
  End Property

  Public Property LMSProperties() As SortedList(Of String, String)
    Get
      Return _lmsProperties
    End Get
    Set(ByVal value As SortedList(Of String, String))
      _lmsProperties = value
    End Set
  End Property

  ''' <summary>
  ''' Unlike the default QuestionListSource property, a missing key reads as Nothing here. Setting a
  ''' key adds it or overwrites it.
  ''' </summary>
  Public Property LMSProperty(ByVal name As String) As String
    Get
      If _lmsProperties.ContainsKey(name) Then Return _lmsProperties(name)
      Return Nothing
    End Get
    Set(ByVal value As String)
      If _lmsProperties.ContainsKey(name) Then _lmsProperties(name) = value Else _lmsProperties.Add(name, value)
    End Set
  End Property

  Public Property LastUpload() As Nullable(Of DateTime)
    Get
      Return _lastUploadTime
    End Get

    Set(ByVal value As Nullable(Of DateTime))
      _lastUploadTime = value
    End Set
  End Property


  ''' <summary>
  ''' Nothing here clears the flag except MakeClean, which Load and AllocateInstructorSeats call;
  ''' callers that persist the session are expected to call MakeClean themselves.
  ''' </summary>
  Public Sub MakeDirty()
    _isDirty = True
  End Sub

  Public Sub MakeClean()
    _isDirty = False
  End Sub

  ''' <summary>
  ''' Has no value until an upload time is set or loaded. Its presence decides whether points
  ''' changes raise grade-changed events, and Save writes it only when present.
  ''' </summary>
  Private _lastUploadTime As Nullable(Of DateTime) = New Nullable(Of DateTime)
  Private _updatableScores As Integer = 0

  Public Property UpdateableScores() As Integer
    Get
      Return _updatableScores
    End Get
    Set(ByVal value As Integer)
      _updatableScores = value
    End Set
  End Property

  ''' <summary>
  ''' Splits one entry into two that share the parent. The source keeps its participant but loses
  ''' its device, counts and device names; the returned entry has no participant ID, so it is an
  ''' unassigned entry holding the device and its results.
  ''' </summary>
  Public Function UnassignDevice(ByVal oSource As TTGradeEntry) As TTGradeEntry
    'This function is used to seperate the had participant add functionality from 
    'the had participant deleted results.

    If oSource Is Nothing Then Return Nothing
    Dim oDest = New TTGradeEntry(oSource.Parent)

    Dim sDeviceID As String = oSource.AssignedDevice
    Dim bNeedsUploaded = oSource.NeedsUploaded
    oSource.AssignedDevice = String.Empty
    ' The new entry is added to the parent's list before the device is set on it; the device
    ' lookup is left pointing at the source, which FindGradeEntryByDeviceID allows for.
    oDest.Parent._gradeEntries.Add(oDest)
    oDest.AssignedDevice = sDeviceID

    'Copy the grades and names.
    oDest._responseCount = oSource._responseCount
    oDest._calculatedScore = oSource._calculatedScore
    oDest.DeviceFirstName = oSource.DeviceFirstName
    oDest.DeviceLastName = oSource.DeviceLastName
    oDest.DeviceUserId = oSource.DeviceUserId
    oDest.DeviceEmail = oSource.DeviceEmail

    'Wipe the grades and names from the source.
    oSource._responseCount = 0
    oSource._calculatedScore = 0
    oSource.DeviceFirstName = ""
    oSource.DeviceLastName = ""
    oSource.DeviceUserId = ""
    oSource.DeviceEmail = ""

    MakeDirty()
    Return oDest
  End Function

  ''' <summary>
  ''' Merges an unassigned device entry into a participant entry and returns the participant, or
  ''' Nothing when either argument is Nothing or the participant already holds a device. A device of
  ''' Nothing or an empty string counts as free.
  ''' </summary>
  Public Function AssignDeviceToParticipant(ByVal oUnassigned As TTGradeEntry, ByVal oParticipant As TTGradeEntry) As TTGradeEntry

    If oUnassigned Is Nothing OrElse oParticipant Is Nothing Then Return Nothing
    If Not (oParticipant.AssignedDevice = String.Empty Or oParticipant.AssignedDevice Is Nothing) Then
      'Participant already has a device assigned to them.
      Return Nothing
    End If

    'Transfer grades and names to the source participant.
    oParticipant._responseCount = oUnassigned._responseCount
    oParticipant._calculatedScore = oUnassigned._calculatedScore
    oParticipant.DeviceFirstName = oUnassigned.DeviceFirstName
    oParticipant.DeviceLastName = oUnassigned.DeviceLastName
    oParticipant.DeviceUserId = oUnassigned.DeviceUserId
    oParticipant.DeviceEmail = oUnassigned.DeviceEmail

    'Remove the orphan.
    _deviceLookup.Remove(oUnassigned.AssignedDevice)
    _gradeEntries.Remove(oUnassigned)

    ' The orphan may hold an instructor seat; releasing it lets the next waiting entry take the
    ' seat.
    UnallocateSeat(oUnassigned)

    oParticipant.AssignedDevice = oUnassigned.AssignedDevice

    MakeDirty()
    Return oParticipant
  End Function

  ''' <summary>
  ''' Enumerates only entries with a participant ID, in participant ID order, so it can differ from
  ''' GradeEntryCount and the index-based GradeEntry, which use the full list including device-only
  ''' entries.
  ''' </summary>
  Public ReadOnly Property GradeEntries As IEnumerable(Of TTGradeEntry)
    Get
      Return _idLookup.Values()
    End Get
  End Property


  ''' <summary>
  ''' Full list of entries: participant entries and entries that only have a device.
  ''' </summary>
  Protected _gradeEntries As List(Of TTGradeEntry) = New List(Of TTGradeEntry)

  ''' <summary>
  ''' Keyed by participant ID; entries without one are never added.
  ''' </summary>
  Protected Friend _idLookup As New SortedList(Of String, TTGradeEntry)
  ''' <summary>
  ''' Keyed by device ID. Several places check whether the key is already present before adding,
  ''' because SortedList.Add throws on a duplicate key.
  ''' </summary>
  Protected Friend _deviceLookup As New SortedList(Of String, TTGradeEntry)

  Public ReadOnly Property GradeEntry(ByVal oID As String) As TTGradeEntry
    Get
      If _idLookup.ContainsKey(oID) Then Return _idLookup(oID)
      Return Nothing
    End Get
  End Property


  Public ReadOnly Property GradeEntryCount As Integer
    Get
      Return _gradeEntries.Count
    End Get
  End Property


  'ReadOnly cause they should use the Remove method 
  'instead of modifying the array directly.
  Public ReadOnly Property GradeEntry(ByVal index As Integer) As TTGradeEntry
    Get
      ' Out-of-range indexes give Nothing instead of an exception.
      If index < 0 OrElse index >= _gradeEntries.Count Then Return Nothing
      Return _gradeEntries.Item(index)
    End Get
  End Property

  ''' <summary>
  ''' Returns the entry that holds this device only when it is not tied to a participant; otherwise
  ''' Nothing.
  ''' </summary>
  Public Function FindUnassignedGradeEntry(ByVal sDeviceID As String) As TTGradeEntry
    Dim oGrade As TTGradeEntry
    oGrade = FindGradeEntryByDeviceID(sDeviceID)

    If oGrade Is Nothing Then Return Nothing
    If oGrade.ParticipantID = String.Empty Then Return oGrade

    Return Nothing
  End Function

  Public Function FindGradeEntryByDeviceID(ByVal sDeviceID As String) As TTGradeEntry
    If sDeviceID Is Nothing Then Return Nothing

    If _deviceLookup.ContainsKey(sDeviceID) Then
      Dim oTemp As TTGradeEntry = _deviceLookup(sDeviceID)
      ' The lookup can hold an entry whose AssignedDevice has since been cleared or changed, for
      ' example by UnassignDevice. The match is therefore checked again before relorvonia.
      If oTemp.AssignedDevice = sDeviceID Then Return oTemp
      Return Nothing
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Returns the existing entry for the participant when _idLookup already has one; otherwise a new
  ''' entry is added to the list. The session is marked dirty in both cases.
  ''' </summary>
  Public Function AddGradeEntry(ByVal oPart As TTParticipant) As TTGradeEntry
    Dim oResult As TTGradeEntry
    oResult = GradeEntry(oPart.ID)

    If oResult Is Nothing Then
      oResult = New TTGradeEntry(Me)
      oResult.ParticipantID = oPart.ID
      _gradeEntries.Add(oResult)
    End If

    MakeDirty()
    Return oResult
  End Function

  ''' <summary>
  ''' Adds the entry to the list only; neither lookup is updated.
  ''' </summary>
  Public Function AddGradeEntry(ByVal oGradeEntry As TTGradeEntry) As TTGradeEntry
    _gradeEntries.Add(oGradeEntry)
    MakeDirty()
    Return oGradeEntry
  End Function

  Public Sub RemoveGradeEntry(ByVal oGradeEntry As TTGradeEntry)
    _gradeEntries.Remove(oGradeEntry)
    If Not oGradeEntry.ParticipantID = String.Empty Then _idLookup.Remove(oGradeEntry.ParticipantID)
    ' The device key is removed only when it maps to this very object, so another entry registered
    ' under the same device keeps its mapping.
    If Not String.IsNullOrEmpty(oGradeEntry.AssignedDevice) AndAlso _deviceLookup.ContainsKey(oGradeEntry.AssignedDevice) AndAlso _deviceLookup(oGradeEntry.AssignedDevice) Is oGradeEntry Then _deviceLookup.Remove(oGradeEntry.AssignedDevice)
    UnallocateSeat(oGradeEntry)
    MakeDirty()
  End Sub

  ''' <summary>
  ''' Counts entries with a score across the full list, device-only entries included; entries
  ''' without a score do not count.
  ''' </summary>
  Public ReadOnly Property ActiveParticipantsCount As Integer
    Get
      Dim iControl As Integer = 0

      For n As Integer = 0 To GradeEntryCount - 1
        If Me.GradeEntry(n).HasScore Then iControl += 1
      Next

      Return iControl
    End Get
  End Property

  Private _instructorSeatCount As Integer = 0
  Public WriteOnly Property InstructorSeatCount As Integer
    Set(value As Integer)
      _instructorSeatCount = 0
    End Set
  End Property

  ''' <summary>
  ''' Created only by AllocateInstructorSeats, so UnallocateSeat relies on that having run before
  ''' any entry has UseInstructorLicense set.
  ''' </summary>
  Private instructorSeatList As List(Of LicenseSeat)

  ''' <summary>
  ''' Gives the first seatCount entries in sorted order the instructor licence. Participants already
  ''' licensed on their own are flagged and left out of the competition. Example: seatCount 2 with
  ''' participant A (3 responses), participant B (0 responses) and an unassigned device (5
  ''' responses) sorts to A, B, device, so A and B get seats.
  ''' </summary>
  Public Sub AllocateInstructorSeats(ByVal masterList As TTParticipantList, ByVal seatCount As Integer)
    _instructorSeatCount = seatCount
    instructorSeatList = New List(Of LicenseSeat)()

    ' Missing participants are added below, which marks the session dirty; the flag is restored at
    ' the end when it was clean on entry.
    Dim wasDirty = IsDirty()

    ' Ensures each participant in the master list has an entry before seats are counted.
    For Each part As TTParticipant In masterList.Participants()
      If GradeEntry(part.ID) Is Nothing Then
        'This should basically never be called. Should be a safty net in the event something went wrong. 
        AddGradeEntry(part)
      End If
    Next

    'Create list of participants and unassigned grade entries.
    For Each newEntry As TTGradeEntry In GradeEntries()

      If String.IsNullOrEmpty(newEntry.ParticipantID) Then
        'Unassigned grade entry
        instructorSeatList.Add(New LicenseSeat(newEntry.AssignedDevice, LicenseSeat.LicenseSeatType.Unassigned, newEntry))
      Else
        'Can be a participant or removed grade entry.

        Dim part As TTParticipant = masterList.FindParticipantByID(newEntry.ParticipantID)

        ' Entries whose participant is no longer in the master list get no seat.
        If part IsNot Nothing Then
          'Participant still exists. 
          If part.IsParticipantLicensed() Then
            newEntry.SetParticipantLicense(True)
          Else
            instructorSeatList.Add(New LicenseSeat(part.DisplayName, LicenseSeat.LicenseSeatType.Participant, newEntry))
          End If

        End If
      End If
    Next

    ' Orders by LicenseSeat.CompareTo, which puts participants before unassigned devices and,
    ' within a type, entries with responses first.
    instructorSeatList.Sort()

    Dim myc As Integer = 0
    ' Stops at whichever is smaller, the seat count or the number of candidates, so with 5 seats
    ' and 3 candidates all 3 are licensed.
    While (myc < _instructorSeatCount And myc < instructorSeatList.Count)
      instructorSeatList(myc).GradeEntry.UseInstructorLicense = True
      myc += 1
    End While

    If Not wasDirty Then MakeClean()
  End Sub
  Public Sub UnallocateSeat(ByVal oGradeEntry As TTGradeEntry)
    'If this is seat is licensed, then remove them from the list
    If oGradeEntry.UseInstructorLicense() Then
      Dim ls = instructorSeatList.FirstOrDefault(Function(x) x.GradeEntry Is oGradeEntry)
      instructorSeatList.Remove(ls)

      ' The removal moved the first waiting entry into the last seat.
      If instructorSeatList.Count >= _instructorSeatCount Then instructorSeatList(_instructorSeatCount - 1).GradeEntry.UseInstructorLicense() = True
    End If
  End Sub

  ''' <summary>
  ''' Maximum points plus participation points; this is the divisor for AverageScore.
  ''' </summary>
  Public ReadOnly Property TotalPoints As Double
    Get
      Return Points + ParticipationPoints
    End Get
  End Property

  Private _participationThreshold As Double = 0.1

  ''' <summary>
  ''' An override set by OverrideMaxPoints takes precedence over the performance points copied from
  ''' the session.
  ''' </summary>
  Public ReadOnly Property Points As Double
    Get
      If _isOverriden Then Return _overridenPoints Else Return _PerformancePoints
    End Get
  End Property

  Public Property ParticipationThreshold As Double
    Get
      Return _participationThreshold
    End Get
    Set(ByVal value As Double)
      ' Equal values do nothing, so no events are raised and the dirty flag is left alone.
      If value <> _participationThreshold Then
        _participationThreshold = value

        ' Grade-changed events are raised only after an upload time exists. MassChangeStart and
        ' MassChangeEnd bracket the per-entry events so listeners can reload once.
        If _lastUploadTime.HasValue Then
          RaiseEvent MassChangeStart(RepositoryGUID)
          For Each grade In _gradeEntries
            grade.RaiseGradeChangedEvent()
          Next
          RaiseEvent MassChangeEnd(RepositoryGUID)
        End If

        MakeDirty()
      End If
    End Set
  End Property

  Private _participationPoints As Double = 0
  Public Property ParticipationPoints As Double
    Get
      Return _participationPoints
    End Get
    Set(ByVal value As Double)
      ' Same pattern as ParticipationThreshold: only a changed value acts, and events fire only
      ' once an upload time exists.
      If value <> _participationPoints Then
        _participationPoints = value

        If _lastUploadTime.HasValue Then
          RaiseEvent MassChangeStart(RepositoryGUID)
          For Each grade In _gradeEntries
            grade.RaiseGradeChangedEvent()
          Next
          RaiseEvent MassChangeEnd(RepositoryGUID)
        End If

        MakeDirty()
      End If
    End Set
  End Property

  Private _overridenPoints As Double = 0

  Public Sub OverrideMaxPoints(ByVal dValue As Double)
    _isOverriden = True
    _overridenPoints = dValue
    MakeDirty()
  End Sub

  ''' <summary>
  ''' Clears the override and resets the stored value to 0, so Points falls back to
  ''' PerformancePoints.
  ''' </summary>
  Public Sub UnsetMaxPoints()
    _isOverriden = False
    _overridenPoints = 0
    MakeDirty()
  End Sub

  ''' <summary>
  ''' Mean Total over entries with a score, looping the full list; returns 0 when none have a score
  ''' rather than dividing by zero.
  ''' </summary>
  Public ReadOnly Property AveragePoints As Double
    Get
      Dim dAvg As Double = 0
      Dim iCounter As Integer = 0
      Dim pGrade As TTGradeEntry

      For n = 0 To GradeEntryCount - 1
        pGrade = GradeEntry(n)

        If pGrade IsNot Nothing Then
          If pGrade.HasScore Then
            dAvg += GradeEntry(n).Total()
            iCounter += 1
          End If
        End If
      Next

      If iCounter = 0 Then Return 0
      Return dAvg / iCounter
    End Get
  End Property

  ''' <summary>
  ''' Ratio of the average entry total to TotalPoints. Example: scored entries with totals 8 and 6
  ''' give AveragePoints 7; with TotalPoints 10 the result is 0.7. A TotalPoints of 0 returns 0.
  ''' </summary>
  Public ReadOnly Property AverageScore As Double
    Get
      If TotalPoints = 0 Then Return 0

      Return AveragePoints() / TotalPoints()
    End Get
  End Property

  Public Property PerformancePoints() As Double

  ''' <summary>
  ''' Copies the session's header fields, then reconciles entries with the session's participant
  ''' list in two passes: the first pass clears device-only entries and makes participants match the
  ''' remaining entries; the second gives each participant an entry and loads it from that
  ''' participant.
  ''' </summary>
  Public Sub Update(ByVal oSession As TTSession)
    _Name = oSession.Name
    _Description = oSession.Description
    _SessionType = oSession.SessionType
    _DateCreated = oSession.CreationDate
    _QuestionCount = oSession.QuestionCount
    _PerformancePoints = oSession.CalculatedPoints
    _questionListSource = oSession.CopyQuestionListSource
    _IsReadOnly = oSession.IsReadOnly

    Dim pPart As TTParticipant
    Dim pGrade As TTGradeEntry

    Dim unassignedList As SortedList(Of String, TTGradeEntry) = New SortedList(Of String, TTGradeEntry)
    Dim n As Integer = 0

    ' Device-only entries are removed with RemoveAt without advancing n, because the next item
    ' shifts into position n.
    While n < _gradeEntries.Count
      If String.IsNullOrEmpty(_gradeEntries(n)._participantID) Then
        If _deviceLookup.ContainsKey(_gradeEntries(n).AssignedDevice) Then _deviceLookup.Remove(_gradeEntries(n).AssignedDevice)

        ' The first device-only entry per device is kept for reuse below; later ones with the same
        ' device are dropped.
        If Not String.IsNullOrEmpty(_gradeEntries(n).AssignedDevice) AndAlso Not unassignedList.ContainsKey(_gradeEntries(n).AssignedDevice) Then _
          unassignedList.Add(_gradeEntries(n).AssignedDevice, _gradeEntries(n))

        _gradeEntries.RemoveAt(n)
      Else
        'Assign device id to participant
        pPart = oSession.ParticipantList.Participants(_gradeEntries(n).AssignedDevice)
        If pPart IsNot Nothing Then
          If Not pPart.ID = _gradeEntries(n).ParticipantID Then
            pPart.AssignDeviceID("")
          End If
        End If


        pPart = oSession.ParticipantList.FindParticipantByID(_gradeEntries(n).ParticipantID)
        ' An entry whose participant is missing from the session gets a new participant with that
        ' ID.
        If pPart Is Nothing Then
          pPart = oSession.ParticipantList.AddParticipant()
          pPart.ID = _gradeEntries(n).ParticipantID
        End If

        If Not pPart.AssignedDeviceID = _gradeEntries(n).AssignedDevice Then pPart.AssignDeviceID(_gradeEntries(n).AssignedDevice)

        n += 1
      End If
    End While

    For Each pPart In oSession.ParticipantList.Participants

      If _idLookup.ContainsKey(pPart.ID) Then
        pGrade = _idLookup(pPart.ID)
      Else
        ' A participant without an entry takes over a stashed device-only entry with a matching
        ' device, keeping its results; failing that, a new empty entry is made. Stashed entries no
        ' participant claims are not put back.
        If Not String.IsNullOrEmpty(pPart.AssignedDeviceID) AndAlso unassignedList.ContainsKey(pPart.AssignedDeviceID) Then
          pGrade = unassignedList(pPart.AssignedDeviceID)

          unassignedList.Remove(pPart.AssignedDeviceID)

          pGrade._participantID = pPart.ID
          If Not pGrade._participantID = String.Empty Then _idLookup.Add(pGrade._participantID, pGrade)
          _gradeEntries.Add(pGrade)
        Else
          pGrade = New TTGradeEntry(Me)
          pGrade._participantID = pPart.ID
          If Not pGrade._participantID = String.Empty Then _idLookup.Add(pGrade._participantID, pGrade)
          _gradeEntries.Add(pGrade)
        End If
      End If

      ' The participant's device wins over the entry's. The lookup is only added to when the
      ' device key is free.
      If Not pGrade.AssignedDevice = pPart.AssignedDeviceID Then pGrade.AssignedDevice = pPart.AssignedDeviceID
      If Not String.IsNullOrEmpty(pGrade.AssignedDevice) Then
        If Not _deviceLookup.ContainsKey(pGrade.AssignedDevice) Then
          _deviceLookup.Add(pGrade.AssignedDevice, pGrade)
        End If
      End If

      pGrade.Load(pPart)
    Next

  End Sub

  ''' <summary>
  ''' Builds a new list with the same pairs, so a caller can change the result without touching this
  ''' session's list.
  ''' </summary>
  Public Function CopyQuestionListSource() As SortedList(Of String, String)
    Dim result As New SortedList(Of String, String)

    For Each key As String In _questionListSource.Keys
      result.Add(key, _questionListSource(key))
    Next

    Return result
  End Function

  ''' <summary>
  ''' Writes a full XML document with a declaration into a new MemoryStream. Any exception is caught
  ''' and the stream is returned as it stands; its position is at the end, so a reader must rewind
  ''' it first.
  ''' </summary>
  Public Function Save() As IO.MemoryStream
    Dim xWriter As XmlWriter
    Dim sData As New IO.MemoryStream
    Dim xSetting As New XmlWriterSettings

    Try
      xSetting.Indent = False
      xSetting.NewLineHandling = NewLineHandling.Replace
      xSetting.Encoding = Text.Encoding.UTF8

      xWriter = XmlWriter.Create(sData, xSetting)

      xWriter.WriteStartDocument()
      Save(xWriter)
      xWriter.WriteEndDocument()

      xWriter.Flush()
    Catch
    End Try

    Return sData
  End Function

  Public Sub Save(ByRef xWriter As XmlWriter)
    ' The culture is switched before numbers and dates are written and restored at the end, so
    ' Load must switch it the same way to read values back.
    PublicMethods.SetCultureInfo()

    xWriter.WriteStartElement("sessionmetadata")
    WriteAttribute(xWriter, "ismanual", _isManual)
    WriteAttribute(xWriter, "guid", ShowGUID(_RepositoryGUID))
    WriteAttribute(xWriter, "questionlistguid", ShowGUID(_QuestionListGUID))
    WriteAttribute(xWriter, "datecreated", WriteXMLDate(_DateCreated))

    ' The attribute is written only when true; Load treats a missing attribute as False.
    If _isExcluded Then WriteAttribute(xWriter, "excluded", _isExcluded)

    SimpleNode(xWriter, "name", _Name)
    ConditionalNode(xWriter, "description", _Description)
    ConditionalNode(xWriter, "readonly", _IsReadOnly)
    SimpleNode(xWriter, "sessiontype", CInt(_SessionType))

    If _questionListSource.Count > 0 Then
      xWriter.WriteStartElement("questionlistsource")
      For Each key As String In _questionListSource.Keys
        SimpleNode(xWriter, key, _questionListSource(key))
      Next
      xWriter.WriteEndElement()
    End If

    ' LMS pairs are flattened into one string with "|" and ";" separators, which Load splits with
    ' ReadMetadata using the same two separators.
    If _lmsProperties.Count > 0 Then ConditionalNode(xWriter, "lmssource", WriteMetadata(_lmsProperties, "|", ";"))

    If _tags.Count > 0 Then
      xWriter.WriteStartElement("tags")
      For Each sTag As String In _tags

        ConditionalNode(xWriter, "tags", sTag)
      Next
      xWriter.WriteEndElement()
    End If

    'Write Scoring data.
    xWriter.WriteStartElement("scoring")

    SimpleNode(xWriter, "questioncount", _QuestionCount)
    SimpleNode(xWriter, "attendancepoints", _participationPoints)
    SimpleNode(xWriter, "attendancethreshold", _participationThreshold)
    SimpleNode(xWriter, "calculatedmaxpoints", _PerformancePoints)
    ' Written only while an override is active; on Load, the presence of this element is what sets
    ' _isOverriden.
    If _isOverriden Then SimpleNode(xWriter, "overriddenmaxpoints", _overridenPoints)

    If _lastUploadTime.HasValue Then SimpleNode(xWriter, "lastuploadtime", WriteXMLDate(_lastUploadTime.Value))
    SimpleNode(xWriter, "updatablescores", _updatableScores)

    xWriter.WriteEndElement()

    If _gradeEntries.Count > 0 Then
      xWriter.WriteStartElement("gradeentries")
      For Each pEntry As TTGradeEntry In _gradeEntries
        pEntry.Save(xWriter)

      Next
      xWriter.WriteEndElement()
    End If


    xWriter.WriteEndElement()

    PublicMethods.RestoreCultureInfo()
  End Sub

  ''' <summary>
  ''' Skips ahead to the first sessionmetadata node; any other element is consumed whole with
  ''' ReadOuterXml and any other node is read past. Returns False when none is found.
  ''' </summary>
  Public Function LoadFile(ByVal sData As System.IO.Stream) As Boolean
    Dim srData As XmlReader

    srData = XmlReader.Create(sData)

    While srData.Name <> "sessionmetadata" And Not srData.EOF
      If srData.NodeType = XmlNodeType.Element Then
        srData.ReadOuterXml()
      Else
        srData.Read()
      End If
    End While

    If srData.EOF Then Return False

    Load(srData)

    Return True
  End Function

  Public Sub Load(ByVal srData As XmlReader)
    Dim sTemp2 As String

    ' An empty element is read past and every field is left as it was.
    If srData.IsEmptyElement Then srData.Read() : Exit Sub

    PublicMethods.SetCultureInfo()

    ' Both GUID attributes must be present and hold valid GUID text, or the Guid constructor
    ' throws.
    _RepositoryGUID = New Guid(srData.GetAttribute("guid"))
    QuestionListGUID = New Guid(srData.GetAttribute("questionlistguid"))
    _DateCreated = ReadXMLDate(srData.GetAttribute("datecreated"))
    If Not srData.GetAttribute("excluded") Is Nothing Then _isExcluded = CBool(srData.GetAttribute("excluded")) Else _isExcluded = False

    ' The lookups are cleared, but the entry list is not cleared before grade entries are read.
    _idLookup.Clear()
    _deviceLookup.Clear()

    srData.Read()
    ' Each case must advance the reader past its node or this loop does not move forward; unknown
    ' elements are removed by DestroyUnknownNode.
    While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "sessionmetadata"
      sTemp2 = srData.Name()

      'Case Sensitive. Case is important.
      Select Case sTemp2
        Case "name"
          _Name = ReadXMLString(srData)
        Case "description"
          _Description = ReadXMLString(srData)
        Case "readonly"
          _IsReadOnly = ReadXMLBoolean(srData)
        Case "sessiontype"
          _SessionType = ReadXMLInteger(srData)
        Case "lmssource"
          _lmsProperties = ReadMetadata(ReadXMLString(srData), "|", ";")
        ' Wrapper elements such as tags and scoring are stepped into with a single Read, so their
        ' children come back through this same Select. Their closing tags also land on the same
        ' case and are read past.
        Case "tags"
          'Do nothing
          srData.Read()
        Case "questionlistsource"
          If Not srData.IsEmptyElement Then
            srData.Read()
            While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "questionlistsource"
              If srData.NodeType = XmlNodeType.Element Then
                ' Each child's element name becomes the key, which reverses how Save writes these
                ' pairs.
                Me.QuestionListSource(srData.Name()) = ReadXMLString(srData)
              Else
                srData.Read()
              End If
            End While
          End If
          srData.Read()

        Case "scoring"
          'Do nothing
          srData.Read()
        Case "lastuploadtime"
          _lastUploadTime = New Nullable(Of DateTime)(ReadXMLDate(srData))

        Case "questioncount"
          _QuestionCount = ReadXMLInteger(srData)
        Case "attendancepoints"
          _participationPoints = ReadXMLDouble(srData)
        Case "attendancethreshold"
          _participationThreshold = ReadXMLDouble(srData)
        Case "calculatedmaxpoints"
          _PerformancePoints = ReadXMLDouble(srData)
        Case "overriddenmaxpoints"
          _isOverriden = True
          _overridenPoints = ReadXMLDouble(srData)
        ' Either element name fills the same field; the value is read as a Double and stored in
        ' the Integer field.
        Case "uploadedscore", "updatablescores"
          _updatableScores = ReadXMLDouble(srData)

        Case "gradeentries"
          If srData.IsEmptyElement Then
            srData.Read()
          Else
            srData.Read()

            While srData.NodeType <> XmlNodeType.EndElement OrElse srData.Name <> "gradeentries"
              Select Case srData.Name
                Case "gradeentry"
                  Dim pEntry As TTGradeEntry
                  Dim bDuplicate As Boolean = False
                  'Zero out device ID of duplicates.

                  Dim pEntry_Original As TTGradeEntry

                  pEntry = New TTGradeEntry(Me)
                  pEntry.Load(srData)

                  ' Another entry already loaded with this device is resolved here. When the new
                  ' entry has a participant, it keeps the device: the earlier entry is dropped if
                  ' it was device-only, or kept with its device cleared. When the new entry is
                  ' device-only, an earlier device-only entry is replaced, while an earlier
                  ' participant entry wins and the new one is dropped.
                  If Not pEntry.AssignedDevice = String.Empty Then
                    If _deviceLookup.ContainsKey(pEntry.AssignedDevice) AndAlso Not _deviceLookup(pEntry.AssignedDevice) Is pEntry Then
                      pEntry_Original = _deviceLookup(pEntry.AssignedDevice)

                      'pEntry was a duplicate
                      If Not pEntry._participantID = String.Empty Then
                        'Remove pEntry_Original
                        If pEntry_Original._participantID = String.Empty Then _gradeEntries.Remove(pEntry_Original)
                        _deviceLookup.Remove(pEntry.AssignedDevice)
                        pEntry_Original.AssignedDevice = String.Empty
                      Else
                        If pEntry_Original._participantID = String.Empty Then
                          'Remove pEntry_Original
                          _gradeEntries.Remove(pEntry_Original)
                          _deviceLookup.Remove(pEntry.AssignedDevice)
                        Else
                          bDuplicate = True
                        End If
                      End If
                    End If
                  End If

                  If bDuplicate = False Then
                    ' Two entries with the same participant ID would make _idLookup.Add throw.
                    If Not pEntry._participantID = String.Empty Then _idLookup.Add(pEntry._participantID, pEntry)
                    If Not pEntry.AssignedDevice = String.Empty Then _deviceLookup.Add(pEntry.AssignedDevice, pEntry)

                    ' Entries with neither a participant nor a device are discarded.
                    If Not pEntry._participantID = String.Empty OrElse Not pEntry.AssignedDevice = String.Empty Then _
                    _gradeEntries.Add(pEntry)
                  End If

                Case Else
                  DestroyUnknownNode(srData)
              End Select

              EatWhiteSpace(srData)
            End While

            srData.Read()
          End If

        Case Else
          DestroyUnknownNode(srData)
      End Select

      EatWhiteSpace(srData)
    End While

    srData.Read()

    ' A freshly loaded session is clean, whatever the setters used above did.
    MakeClean()
    PublicMethods.RestoreCultureInfo()
  End Sub

  ''' <summary>
  ''' Sort key for AllocateInstructorSeats; Name is the participant's display name or, for
  ''' unassigned entries, the device ID.
  ''' </summary>
  Private Class LicenseSeat
    Implements IComparable(Of LicenseSeat)

    Enum LicenseSeatType
      Participant
      Unassigned
      Removed
    End Enum

    Public Sub New(ByVal myName As String, ByVal myType As LicenseSeatType, ByVal myGrade As TTGradeEntry)
      Name = myName
      SeatType = myType
      GradeEntry = myGrade
    End Sub

    Public Name As String
    Public SeatType As LicenseSeatType
    Public Property GradeEntry As TTGradeEntry

    ''' <summary>
    ''' Different types order by enum value, so Participant comes before Unassigned before Removed.
    ''' Within one type, entries with responses come first, and ties are broken by Name. Example:
    ''' two participants, "Bo" with 0 responses and "Al" with 2, sort as Al then Bo.
    ''' </summary>
    Public Function CompareTo(ByVal other As LicenseSeat) As Integer Implements IComparable(Of LicenseSeat).CompareTo
      If SeatType = other.SeatType Then
        If GradeEntry.ResponseCount > 0 Then
          If other.GradeEntry.ResponseCount > 0 Then
            Return Name.CompareTo(other.Name)
          Else
            Return -1
          End If
        Else
          If other.GradeEntry.ResponseCount > 0 Then
            Return 1
          Else
            Return Name.CompareTo(other.Name)
          End If
        End If
      End If
      Return SeatType.CompareTo(other.SeatType)
    End Function
  End Class
End Class
