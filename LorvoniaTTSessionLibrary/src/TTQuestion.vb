' Models one question of a polling session as an abstract base: text and HTML, display and timing
' settings, attached files, standards and free-form metadata, plus the responses received, keyed
' by device ID, and a per-device history of every submission. Derived types supply the question
' type, per-response scoring and the XML Load and Save wrappers. This class supplies the shared
' child-element readers and writers, seat-limited result sets, leaderboards and HTML page
' building. Most members reach through Parent, the owning TTSession, for responders, participants,
' groups, versions, seat count and template. Setters raise PropertyChanged only when the value
' actually changes.
Imports System.ComponentModel
Imports System.Text
Imports System.Xml
Imports Lorvonia.TTSessionLibrary.HTMLUtilities

''' <summary>
''' Each response is linked both ways. The question's _responses maps the normalized device ID to
''' the TTResponse, and the responder's own _responses maps this question's Key to the same object.
''' AddResponse, DealWithInvalid, RemoveResponse, MakeAnonymous and Remove each create or break both
''' links together.
''' </summary>
Public MustInherit Class TTQuestion
    Implements ITTQuestion, INotifyPropertyChanged

#Region "Private Variables"

    ''' <summary>
    ''' Set to True by AddResponse whenever a response arrives; the Asked property writes it without
    ''' any change notification.
    ''' </summary>
    Friend _asked As Boolean = False
    ''' <summary>
    ''' _team and _demographicAssignment are coupled through the Team and GroupAssignment setters:
    ''' while _team is True the assignment flag is held at True.
    ''' </summary>
    Friend _team As Boolean = False
    Friend _demographicAssignment As Boolean = False
    Protected _files As New List(Of String)
    Protected _filesRationale As New List(Of String)
    ''' <summary>
    ''' Free-form metadata. SaveMetadata writes it back in the SortedList's key order, LoadMetaData
    ''' replaces it wholesale, and the TTProperty accessor reads and writes it with upper-cased
    ''' keys.
    ''' </summary>
    Private _properties As New SortedList(Of String, String)
    Protected UnknownAttributes As New Dictionary(Of String, String)
    Protected UnknownChildren As New Dictionary(Of String, XmlNode)
    Friend IsValid As Boolean = True
    ''' <summary>
    ''' _html starts as an empty string while _htmlRationale starts as Nothing. VB string comparison
    ''' treats Nothing and empty as equal, so the setters below see no change between the two and
    ''' raise nothing.
    ''' </summary>
    Private _html As String = String.Empty
    Private _htmlRationale As String
    ''' <summary>
    ''' Both times default to Date.MinValue. Response and history times are saved as milliseconds
    ''' from _startTime, and speed scoring and the fastest-responder report measure from it, so
    ''' StartTime must be set before responses are loaded or ranked.
    ''' </summary>
    Protected _startTime As Date = Date.MinValue
    Protected _endTime As Date = Date.MinValue
    Private _useCorrectAnswerIndicator As Boolean = False
    Private _anonymous As Boolean = False
    Private _countdownTime As Integer = 0
    Private _picture As Boolean = False
    Private _showResults As Boolean = True
    Private _firstResponseOnly As Boolean = False
    Private _responseGrid As TTResponseGrid = TTResponseGrid.NONE
    ''' <summary>
    ''' Friend so that ExactCopyQuestion and the group can reach it. The Group setter keeps it in
    ''' step with the group's _questions list.
    ''' </summary>
    Friend _group As TTQuestionGroup = Nothing
    Private _isReadOnly As Boolean = False

#End Region

#Region "Public Variables"

    ''' <summary>
    ''' Raised with a property name by ShowResults and by every TTProperty write. It is separate
    ''' from PropertyChanged, which most setters raise instead.
    ''' </summary>
    Public Event TTPropertyChanged(name As String)

    Public Enum TTResponseGrid
        NONE
        TABLE
        RESPONSE
        NONRESPONSE
    End Enum

#End Region

#Region "Constructor"

    ''' <summary>
    ''' With a parent, the session's Key counter is incremented and its new value becomes this
    ''' question's Key: a counter at 4 gives Key "5". Without a parent, Key stays Nothing. SourceID
    ''' is first emptied and then replaced by a fresh GUID string that is independent of GUID and
    ''' RepollGUID. The scoring info is created after Parent is assigned and receives this question.
    ''' </summary>
    Sub New(ByVal oParent As TTSession)
        GUID = Guid.NewGuid
        RepollGUID = Guid.NewGuid
        SourceID = String.Empty
        CountdownTimer = False
        IncludeinParticipantList = False
        Wager = Nothing
        Standards = New List(Of TTStandard)

        If oParent IsNot Nothing Then
            Parent = oParent
            Parent.Key += 1
            Key = CStr(Parent.Key)
        End If

        _scoringInfo = New TTScoringInfo(Me)

        SourceID = PublicMethods.ShowGUID(Guid.NewGuid)
    End Sub

#End Region

#Region "Interfaces"

    Public Property Parent As TTSession
    Public Property Key As String Implements ITTQuestion.Key
    Public Property GUID As Guid
    Public Property RepollGUID As Guid
    Public Property SourceID As String
    Public Property CountdownTimer As Boolean
    Public Property IncludeinParticipantList As Boolean
    Public Property IsPictureQuestion As Boolean Implements ITTQuestion.IsPictureQuestion
    Public MustOverride ReadOnly Property TPQuestionType As TTQuestionType Implements ITTQuestion.TPQuestionType
    Public MustOverride ReadOnly Property BaseQuestionType As TTQuestionType

    Public MustOverride Function GetResults() As TTResults Implements ITTQuestion.GetResults
    Public MustOverride Function GetResults(ByVal oList As ICollection(Of TTParticipant)) As TTResults Implements ITTQuestion.GetResults
    Public MustOverride Sub Load(ByVal srData As XmlReader)
    Public MustOverride Sub Save(ByRef xWriter As XmlWriter, Optional bQuestionList As Boolean = False)

    Public Overridable Sub AddToParticipantList()
    End Sub

    ''' <summary>
    ''' When True, AddResponse and DealWithInvalid ignore any further submission from a device that
    ''' already has a response, including its history entry.
    ''' </summary>
    Public Overridable Property FirstResponseOnly As Boolean
        Get
            Return _firstResponseOnly
        End Get
        Set(value As Boolean)
            If _firstResponseOnly <> value Then
                _firstResponseOnly = value
                NotifyPropertyChanged("FirstResponseOnly")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only setter here that raises both PropertyChanged and TTPropertyChanged.
    ''' </summary>
    Public Property ShowResults As Boolean
        Get
            Return _showResults
        End Get
        Set(value As Boolean)
            If _showResults <> value Then
                _showResults = value
                NotifyPropertyChanged("ShowResults")
                RaiseEvent TTPropertyChanged("ShowResults")
            End If
        End Set
    End Property

    Public Property ResponseGrid As TTResponseGrid
        Get
            Return _responseGrid
        End Get
        Set(value As TTResponseGrid)
            If _responseGrid <> value Then
                _responseGrid = value
                NotifyPropertyChanged("ResponseGrid")
            End If
        End Set
    End Property

    Public Property HTML As String Implements ITTQuestion.HTML
        Get
            Return _html
        End Get
        Set(value As String)
            If _html <> value Then
                _html = value
                NotifyPropertyChanged("HTML")
            End If
        End Set
    End Property

    Public Property HTMLRationale As String Implements ITTQuestion.HTMLRationale
        Get
            Return _htmlRationale
        End Get
        Set(value As String)
            If _htmlRationale <> value Then
                _htmlRationale = value
                NotifyPropertyChanged("HTMLRationale")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Image paths in the stored HTML are rewritten against the session's WorkingDirectory, so
    ''' Parent must be set. The stored HTML itself is left unchanged.
    ''' </summary>
    Public ReadOnly Property HTMLWithFullImagePaths As String Implements ITTQuestion.HTMLWithFullImagePaths
        Get
            Dim fullHtml As String = Common.ConvertImagePathsToFull(Me.HTML, Me.Parent.WorkingDirectory)
            Return fullHtml
        End Get
    End Property

    Public ReadOnly Property HTMLRationaleWithFullImagePaths As String Implements ITTQuestion.HTMLRationaleWithFullImagePaths
        Get
            Dim fullRationale As String = Common.ConvertImagePathsToFull(Me.HTMLRationale, Me.Parent.WorkingDirectory)
            Return fullRationale
        End Get
    End Property

    Public Property StartTime As Date
        Get
            Return _startTime
        End Get
        Set(value As Date)
            If _startTime <> value Then
                _startTime = value
                NotifyPropertyChanged("StartTime")
            End If
        End Set
    End Property

    Public Property EndTime As Date
        Get
            Return _endTime
        End Get
        Set(value As Date)
            If _endTime <> value Then
                _endTime = value
                NotifyPropertyChanged("EndTime")
            End If
        End Set
    End Property

    Public Property UseCorrectAnswerIndicator As Boolean
        Get
            Return _useCorrectAnswerIndicator
        End Get
        Set(value As Boolean)
            If _useCorrectAnswerIndicator <> value Then
                _useCorrectAnswerIndicator = value
                NotifyPropertyChanged("UseCorrectAnswerIndicator")
            End If
        End Set
    End Property

    Public Property Anonymous As Boolean
        Get
            Return _anonymous
        End Get
        Set(value As Boolean)
            If _anonymous <> value Then
                _anonymous = value
                NotifyPropertyChanged("Anonymous")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The countdown time when counting down to the start time.
    ''' </summary>
    Public Property CountdownTime As Integer
        Get
            Return _countdownTime
        End Get
        Set(value As Integer)
            If _countdownTime <> value Then
                _countdownTime = value
                NotifyPropertyChanged("CountdownTime")
            End If
        End Set
    End Property

    Public Property Picture As Boolean
        Get
            Return _picture
        End Get
        Set(value As Boolean)
            If _picture <> value Then
                _picture = value
                NotifyPropertyChanged("Picture")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A question moving between groups is removed from the old group's _questions before it is
    ''' added to the new one, so it is listed only in the group it points at. Assigning Nothing only
    ''' detaches the question, and assigning the same group again does nothing.
    ''' </summary>
    Public Property Group As TTQuestionGroup
        Get
            Return _group
        End Get
        Set(value As TTQuestionGroup)
            If value IsNot _group Then
                If _group IsNot Nothing Then
                    _group._questions.Remove(Me)
                End If
                _group = value
                If value IsNot Nothing Then
                    value._questions.Add(Me)
                End If
                NotifyPropertyChanged("Group")
            End If
        End Set
    End Property

    Public ReadOnly Property EmptyQuestionText As String
        Get
            Return _emptyQuestionText
        End Get
    End Property

    Public ReadOnly Property HasScreenshot As Boolean
        Get
            Return Me.Parent.ContainsScreenshots(Me)
        End Get
    End Property

    Public Property Wager As TTWager

    Public Property Standards As List(Of TTStandard)

#End Region

#Region "Lossless Score"

    ''' <summary>
    ''' Returns how many responses go beyond the session's seat count, or 0. It returns 0 at once
    ''' when SeatCount exceeds the response count or when the parent's bypass flag is set;
    ''' ignoreMarketType picks which flag. Otherwise, on an anonymous question each licensed
    ''' responder adds a seat. Each valid response that counts (every one when anonymous, only
    ''' unlicensed ones otherwise) uses one seat. Example: SeatCount 3 and five responses, four
    ''' valid and unlicensed, not anonymous: 3 − 4 = −1, so 1 is returned.
    ''' </summary>
    Public ReadOnly Property ExceedsSeatCount(Optional ignoreMarketType As Boolean = False) As Integer
        Get
            'initial check - for now
            Dim iRemaining As Integer = Parent.SeatCount
            If ignoreMarketType = False Then
                If iRemaining > _responses.Count OrElse Parent.IgnoreResultRestrictions Then Return 0
            Else
                If iRemaining > _responses.Count OrElse Parent.IgnoreResultsRestrictionsWithoutMarketType Then Return 0
            End If

            'count anonymous response objects / remove responders without response objects from the count
            If Anonymous Then
                For Each r As TTResponder In Parent.Responders
                    If r.Participant IsNot Nothing Then
                        If r.Participant.IsParticipantLicensed Then iRemaining += 1
                    End If
                Next
            End If

            For Each r As TTResponse In _responses.Values
                If Not r.Invalid Then
                    ' On an anonymous question the responses have no Responder, so OrElse must
                    ' short-circuit before Responder.Participant is reached.
                    If Anonymous OrElse Not r.Responder.Participant.IsParticipantLicensed Then
                        iRemaining -= 1
                    End If
                End If
            Next

            If iRemaining < 0 Then
                'exceeds seat count - kill off as necessary
                Return -iRemaining
            Else
                'not exceeding - return 0
                Return 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' A Nothing list means the whole session participant list is counted.
    ''' </summary>
    Protected Function GetParticipantListCount(ByVal olist As ICollection(Of TTParticipant)) As Integer
        If olist Is Nothing Then
            Return Parent.ParticipantList.Count
        Else
            Return olist.Count
        End If
    End Function

    ''' <summary>
    ''' Picks the responses that fit within the seat count, optionally limited to the given
    ''' participants. With IgnoreResultRestrictions, the set is returned unsorted and unlimited.
    ''' Otherwise, responses are sorted by TTResponse's own ordering and taken in that order, so
    ''' which ones survive the limit depends on that sort. Invalid responses are left out on this
    ''' path.
    ''' </summary>
    Protected Function GetRestrictedResponseSet(ByVal oList As ICollection(Of TTParticipant)) As List(Of TTResponse)
        Dim l As New List(Of TTResponse)
        Dim fl As New List(Of TTResponse)
        Dim lookup As SortedList(Of String, TTParticipant) = Nothing
        Dim maxCount As Integer = Parent.SeatCount

        'handle IgnoreResultRestrictions
        If Parent.IgnoreResultRestrictions Then
            ' Each participant's AssignedDeviceID is used directly as the response key.
            ' Participants with no matching response are skipped.
            If oList IsNot Nothing Then
                For Each tp As TTParticipant In oList
                    If _responses.ContainsKey(tp.AssignedDeviceID) Then fl.Add(_responses.Item(tp.AssignedDeviceID))
                Next
            Else
                fl.AddRange(_responses.Values)
            End If

            Return fl
        End If

        For Each tr As TTResponse In _responses.Values
            l.Add(tr)
        Next

        l.Sort()

        ' Seats are SeatCount plus one per licensed participant among the session's responders.
        ' Valid responses are then taken in sorted order until the seats run out. Example:
        ' SeatCount 2 and one licensed responder give 3 seats, so only the first three valid
        ' responses are kept.
        If Anonymous Then
            'account for variance, future licensing classes, etc
            For Each r As TTResponder In Parent.Responders
                If r.Participant IsNot Nothing Then
                    If r.Participant.IsParticipantLicensed Then
                        maxCount += 1
                    End If
                End If
            Next
            'build the list
            For Each tr As TTResponse In l
                Dim thisOne As Boolean = False
                If Not tr.Invalid Then
                    If maxCount > 0 Then
                        thisOne = True
                        fl.Add(tr)
                        maxCount -= 1
                    Else
                        Exit For
                    End If
                End If
            Next
        Else
            'should work for both without code (via lookup table), but not going to take any chances at this point as close to final round
            If oList IsNot Nothing Then
                ' SortedList.Add throws ArgumentException if two participants share an
                ' AssignedDeviceID. Empty IDs are left out of the lookup.
                lookup = New SortedList(Of String, TTParticipant)
                For Each tp As TTParticipant In oList
                    If Not String.IsNullOrEmpty(tp.AssignedDeviceID) Then lookup.Add(tp.AssignedDeviceID, tp)
                Next
            End If
            For Each tr As TTResponse In l
                Dim discoveredParticipant As Boolean = False
                If Not tr.Invalid Then
                    ' A licensed participant is always kept without using a seat. An unlicensed
                    ' one uses a seat while any remain and is dropped otherwise. The seat is taken
                    ' before the lookup filter, so an unlicensed response outside oList still uses
                    ' one up. Example: SeatCount 1 and unlicensed A then B, both in oList: A is
                    ' kept and B is dropped.
                    If tr.Responder.Participant.IsParticipantLicensed Then
                        discoveredParticipant = True
                    ElseIf maxCount > 0 Then
                        discoveredParticipant = True
                        maxCount -= 1
                    End If
                    If discoveredParticipant Then
                        If lookup Is Nothing OrElse lookup.ContainsKey(tr.Responder.DeviceID) Then fl.Add(tr)
                    End If
                End If
            Next
        End If

        Return fl
    End Function

#End Region

#Region "Response History"

    Public ReadOnly Property ResponseHistory(ByVal sDeviceID As String) As ResponseHistory
        Get
            ' Looks up the same normalized device ID that AddResponseEntry stores under, and
            ' returns Nothing for a device with no recorded submissions.
            If _responseHistory.ContainsKey(PublicMethods.LTrimZeros(sDeviceID)) Then
                Return _responseHistory.Item(PublicMethods.LTrimZeros(sDeviceID))
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property ResponseHistoryEntries(ByVal sDeviceID As String) As IEnumerable(Of ResponseEntry) Implements ITTQuestion.ResponseHistoryEntries
        Get
            Dim rh As ResponseHistory = ResponseHistory(sDeviceID)
            ' Returns the device's queued entries, or Nothing when the device has no history.
            If Not IsNothing(rh) Then
                Return ResponseHistory(sDeviceID).q
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "Properties"

    Public Property Asked As Boolean
        Get
            Return _asked
        End Get
        Set(value As Boolean)
            _asked = value
        End Set
    End Property

    Public Property IsReadOnly As Boolean
        Get
            Return _isReadOnly
        End Get
        Set(value As Boolean)
            _isReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' Matches by reference, so an equal but separate TTStandard object is not found.
    ''' </summary>
    Public ReadOnly Property HasStandard(ByVal oStandard As TTStandard) As Boolean
        Get
            For x As Integer = 0 To Standards.Count - 1
                If Standards(x) Is oStandard Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Exposes the owning session through the Parent auto-property's backing field, typed as
    ''' ITTQuestionList.
    ''' </summary>
    Private ReadOnly Property ITTQuestion_Parent As ITTQuestionList
        Get
            Return _Parent
        End Get
    End Property

    Public ReadOnly Property IsVersion As Boolean Implements ITTQuestion.IsVersion
        Get
            Return False
        End Get
    End Property

    Public Property Text As String Implements ITTQuestion.Text
        Get
            Return _text
        End Get
        Set(value As String)
            If _text <> value Then
                _text = value
                NotifyPropertyChanged("Text")
            End If
        End Set
    End Property

    Public Property TextRationale As String
        Get
            Return _textRationale
        End Get
        Set(value As String)
            If _textRationale <> value Then
                _textRationale = value
                NotifyPropertyChanged("TextRationale")
            End If
        End Set
    End Property

    Private _text As String = String.Empty
    Private _textRationale As String = String.Empty
    Protected Shared _emptyQuestionText As String = My.Resources.Localization.EmptyQuestionText


    Public ReadOnly Property ScoringInfo As TTScoringInfo Implements ITTQuestion.ScoringInfo
        Get
            Return _scoringInfo
        End Get
    End Property

    Public Overridable ReadOnly Property MaxPoints As Double
        Get
            Return 0.0
        End Get
    End Property

    Public ReadOnly Property Files As IEnumerable(Of String)
        Get
            Return _files
        End Get
    End Property

    Public ReadOnly Property FilesRational As IEnumerable(Of String)
        Get
            Return _filesRationale
        End Get
    End Property

    ''' <summary>
    ''' Writes are ignored while Team is True, so loading "demographic" after "team" cannot clear
    ''' the assignment.
    ''' </summary>
    Public Property GroupAssignment As Boolean
        Get
            Return _demographicAssignment
        End Get
        Set(value As Boolean)
            If _team = False Then
                _demographicAssignment = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turning Team on forces GroupAssignment on. Example: Team = True then GroupAssignment = False
    ''' leaves the assignment True. Team = False followed by GroupAssignment = False clears it.
    ''' </summary>
    Public Property Team As Boolean
        Get
            Return _team
        End Get
        Set(value As Boolean)
            ' Lorvonia Team off leaves GroupAssignment on. It has to be cleared separately.
            _team = value
            If _team Then
                _demographicAssignment = True
            End If
        End Set
    End Property

    Friend ReadOnly Property Base As TTQuestion Implements ITTQuestion.Base
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Keys are compared in upper case, so "Topic" and "TOPIC" address the same entry. "HTMLTEXT"
    ''' is a virtual key: reading it returns HTML when that is non-empty and Text otherwise, and
    ''' writing it sets HTML. Other keys read Nothing when absent, and writing one adds or replaces
    ''' the entry. Every write raises TTPropertyChanged with the upper-cased key. Only the HTMLTEXT
    ''' write also passes through a setter that raises PropertyChanged.
    ''' </summary>
    Public Property TTProperty(ByVal propertyKey As String) As String
        Get
            propertyKey = UCase(propertyKey)
            If propertyKey = "HTMLTEXT" Then
                If Not String.IsNullOrEmpty(Me.HTML) Then
                    Return Me.HTML
                Else
                    Return Me.Text
                End If
            ElseIf _properties Is Nothing Then
                Return Nothing
            ElseIf _properties.ContainsKey(propertyKey) Then
                Return _properties.Item(propertyKey)
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            propertyKey = UCase(propertyKey)
            If propertyKey = "HTMLTEXT" Then
                Me.HTML = value
            ElseIf _properties Is Nothing Then
                _properties = New SortedList(Of String, String)
                _properties.Add(propertyKey, value)
            ElseIf _properties.ContainsKey(propertyKey) Then
                _properties.Item(propertyKey) = value
            Else
                _properties.Add(propertyKey, value)
            End If
            RaiseEvent TTPropertyChanged(propertyKey)
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list on each call from the session's versions that contain this question.
    ''' </summary>
    Public ReadOnly Property VersionList As List(Of TTVersion)
        Get
            Dim oList As New List(Of TTVersion)
            For Each v As TTVersion In Parent.Versions
                If v.ContainsQuestion(Me) Then
                    oList.Add(v)
                End If
            Next
            Return oList
        End Get
    End Property

    ''' <summary>
    ''' Position of this question in Parent.Questions, compared by reference: 0 for the first
    ''' question, and −1 when it is not in the session list, as after Remove.
    ''' </summary>
    Public ReadOnly Property Index As Integer
        Get
            Dim i As Integer = 0
            For Each q As TTQuestion In Parent.Questions
                If q Is Me Then
                    Return i
                Else
                    i += 1
                End If
            Next
            Return -1
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Copies the session template's scoring values and display settings onto this question;
    ''' nothing changes when the session has no template. The four listed types are cast to
    ''' MultiChoiceQuestion to take the bullet style. A derived class reporting one of those types
    ''' must therefore inherit MultiChoiceQuestion, or the cast throws InvalidCastException.
    ''' </summary>
    Public Sub ApplyTemplate()
        Dim oTemplate As TTQuestionListTemplate = Parent.Template
        If oTemplate Is Nothing Then Exit Sub

        Select Case Me.TPQuestionType
            Case TTQuestionType.Unknown

            Case TTQuestionType.MultipleChoice, TTQuestionType.YesNo, TTQuestionType.Matching, TTQuestionType.PriorityRanking
                CType(Me, MultiChoiceQuestion).BulletStyle = oTemplate.BulletStyle
            Case Else

        End Select

        Me.ScoringInfo.Correct = oTemplate.CorrectValue
        Me.ScoringInfo.Incorrect = oTemplate.IncorrectValue
        Me.ShowResults = oTemplate.ShowResults
        Me.UseCorrectAnswerIndicator = oTemplate.CorrectAnswerIndicator
        Me.CountdownTimer = oTemplate.CountdownTimer
        Me.CountdownTime = oTemplate.CountdownTime
        Me.ResponseGrid = oTemplate.ResponseGrid
    End Sub

    ''' <summary>
    ''' Assembles a full XHTML page in the fixed order start, question, end, then passes it to
    ''' HtmlCleanUp with both flags False against the working directory. showCorrectAnswer is not
    ''' used in this base version.
    ''' </summary>
    Public Overridable Function GetQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String Implements ITTQuestion.GetQuestionHTML
        Dim htmlstr As New StringBuilder
        BuildHTMLStart(htmlstr)
        BuildHTMLQuestion(htmlstr)
        BuildHTMLEnd(htmlstr)
        Dim fullHTMLString As String = ProcessHTMLForFullPath(htmlstr.ToString)
        Return fullHTMLString
    End Function

    Public Overridable Function GetPresentationHTML(Optional showCorrectAnswer As Boolean = True) As String Implements ITTQuestion.GetPresentationHTML
        Return GetQuestionHTML(showCorrectAnswer)
    End Function

    ''' <summary>
    ''' Builds the same page as GetQuestionHTML, but HtmlCleanUp is called with both flags True.
    ''' </summary>
    Public Overridable Function GetResponseWareQuestionHTML(Optional showCorrectAnswer As Boolean = True) As String Implements ITTQuestion.GetResponseWareQuestionHTML
        Dim htmlstr As New StringBuilder
        BuildHTMLStart(htmlstr)
        BuildHTMLQuestion(htmlstr)
        BuildHTMLEnd(htmlstr)
        Dim rwCompliantHTMLQuestion As String = ProcessHTMLForResponseWare(htmlstr.ToString)
        Return rwCompliantHTMLQuestion
    End Function

    ''' <summary>
    ''' Opens the body and an inner div that BuildHTMLEnd closes, so the three builders must run
    ''' together and in this order. The body font size comes from Parent.Template, which must be set
    ''' here even though ApplyTemplate tolerates its absence.
    ''' </summary>
    Protected Sub BuildHTMLStart(ByVal htmlText As StringBuilder)
        htmlText.AppendLine("<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Strict//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-strict.dtd"">")
        htmlText.AppendLine("<html xmlns=""http://www.w3.org/1999/xhtml"">")
        htmlText.AppendLine("<head>")
        htmlText.AppendLine("<title>")
        htmlText.AppendLine("</title>")
        htmlText.AppendLine("<meta http-equiv=""content-type"" content=""text/html;charset=utf-8"" />")
        htmlText.AppendLine("<base target='_blank' />")
        htmlText.AppendLine("</head>")
        htmlText.AppendLine("<body style=""font-size: " & Me.Parent.Template.AnswerFontSize & "px;"">")
        htmlText.AppendLine("<div style=""word-wrap: break-word;"">")
    End Sub

    ''' <summary>
    ''' The question div takes its font and size from the template. Stored HTML is appended as it
    ''' is. Without HTML, the plain text is wrapped in a span carrying the same font settings; when
    ''' Text is also empty, the shared empty-question text is wrapped instead.
    ''' </summary>
    Protected Sub BuildHTMLQuestion(ByVal htmlText As StringBuilder)
        htmlText.Append("<div style='padding-bottom:14px; font-family: " & Me.Parent.Template.QuestionFont & ";")
        htmlText.AppendLine(" font-size: " & Me.Parent.Template.QuestionFontSize & "px;'>")

        If String.IsNullOrEmpty(Me.HTML) Then
            htmlText.Append("<span style='font-family: " & Me.Parent.Template.QuestionFont & ";")
            htmlText.Append(" font-size: " & Me.Parent.Template.QuestionFontSize & "px;'>")
        End If

        If Me.HTML <> String.Empty Then
            htmlText.Append(Me.HTML)
        ElseIf Me._text <> String.Empty Then
            htmlText.Append(Me._text)
        Else
            htmlText.Append(_emptyQuestionText)
        End If

        If String.IsNullOrEmpty(Me.HTML) Then
            htmlText.AppendLine("</span>")
        End If
        htmlText.AppendLine("</div>")
    End Sub

    Protected Sub BuildHTMLEnd(ByVal htmlText As StringBuilder)
        htmlText.AppendLine("</div>")
        htmlText.AppendLine("</body>")
        htmlText.AppendLine("</html>")
    End Sub

    Protected Function ProcessHTMLForResponseWare(ByVal incoming As String) As String
        Dim outgoing As String = HtmlCleanUp(incoming, Me.Parent.WorkingDirectory, True, True)
        Return outgoing
    End Function

    Protected Function ProcessHTMLForFullPath(ByVal incoming As String) As String
        Dim outgoing As String = HtmlCleanUp(incoming, Me.Parent.WorkingDirectory, False, False)
        Return outgoing
    End Function


    ''' <summary>
    ''' Paths are trimmed and backslashes become forward slashes before the duplicate check, so "
    ''' img\a.png " and "img/a.png" count as one file. DeleteFile and DeleteRationaleFile normalize
    ''' the same way, so they find the stored form.
    ''' </summary>
    Public Sub AddFile(ByVal sFile As String)
        If Not _files.Contains(Replace(Trim(sFile), "\", "/")) Then _files.Add(Replace(Trim(sFile), "\", "/"))
    End Sub

    Public Sub AddRationaleFile(ByVal sFile As String)
        If Not _filesRationale.Contains(Replace(Trim(sFile), "\", "/")) Then _filesRationale.Add(Replace(Trim(sFile), "\", "/"))
    End Sub

    Public Sub DeleteFile(ByVal sFile As String)
        _files.Remove(Replace(Trim(sFile), "\", "/"))
    End Sub

    Public Sub DeleteRationaleFile(ByVal sFile As String)
        _filesRationale.Remove(Replace(Trim(sFile), "\", "/"))
    End Sub

    ''' <summary>
    ''' Clears only the question files; the rationale file list is kept.
    ''' </summary>
    Public Sub ClearFiles()
        _files.Clear()
    End Sub

    ''' <summary>
    ''' Records one submission in the per-device history and creates the device's ResponseHistory on
    ''' first use. The ID goes through PublicMethods.LTrimZeros, so AddResponse, RemoveResponse and
    ''' the ResponseHistory lookup all share one key form.
    ''' </summary>
    Public Sub AddResponseEntry(ByVal sDeviceID As String, ByVal sResponse As String, ByVal dTime As Date)
        Dim oRH As ResponseHistory

        sDeviceID = PublicMethods.LTrimZeros(sDeviceID)

        If _responseHistory.ContainsKey(sDeviceID) Then
            oRH = _responseHistory.Item(sDeviceID)
        Else
            oRH = New ResponseHistory(sDeviceID)
            _responseHistory.Add(oRH.DeviceID, oRH)
        End If
        oRH.AddResponseEntry(sResponse, dTime)
    End Sub

    ''' <summary>
    ''' Copies another question by saving it to an in-memory XML stream with the question-list flag
    ''' and reading it back through this question's Load. Whatever Save writes is copied, except the
    ''' start, end and elapsed times that the flag leaves out. Culture settings are switched for the
    ''' whole copy and restored at the end.
    ''' </summary>
    Friend Sub ExactCopyQuestion(ByVal oSource As TTQuestion)
        Dim oMemoryStream As New IO.MemoryStream
        Dim xwSQL As XmlWriter = XmlWriter.Create(oMemoryStream)
        Dim srSQL As XmlReader
        PublicMethods.SetCultureInfo()

        'pass 1 - pull out group
        xwSQL.WriteStartDocument()
        oSource.Save(xwSQL, True)
        xwSQL.WriteEndDocument()
        xwSQL.Close()
        oMemoryStream.Position = 0
        srSQL = XmlReader.Create(oMemoryStream)
        ' The first Read lands on the XML declaration written by WriteStartDocument, and the
        ' second lands on the question's root element, where Load starts.
        srSQL.Read()
        srSQL.Read()
        Load(srSQL)
        srSQL.Close()
        oMemoryStream.Close()

        'pass 2 - reuest group
        If oSource.Group IsNot Nothing Then
            ' The group is resolved again in this question's own session. The copy leaves its
            ' current group, _group is set directly without the Group setter and its
            ' PropertyChanged, and the question is added to the resolved group's list at the end.
            If Not IsNothing(_group) Then _group._questions.Remove(Me)
            _group = Nothing
            'search for group if it exists
            For x As Integer = 0 To Parent.GroupCount - 1
                ' Groups are matched by ID, so a source from another session joins the same-ID
                ' group here when one exists.
                If Parent.Group(x).ID = oSource.Group.ID Then
                    _group = Parent.Group(x)
                    Exit For
                End If
            Next
            If _group Is Nothing Then
                'legacy or desperate search for decentralized sources
                Dim oGroup As TTQuestionGroup
                ' When no group has that ID, a new group is added to the session and filled by
                ' passing the source group through XML the same way as the question.
                oGroup = Parent.AddGroup
                oMemoryStream = New IO.MemoryStream
                xwSQL = XmlWriter.Create(oMemoryStream)
                xwSQL.WriteStartDocument()
                oSource.Group.Save(xwSQL, True)
                xwSQL.WriteEndDocument()
                xwSQL.Close()
                oMemoryStream.Position = 0
                srSQL = XmlReader.Create(oMemoryStream)
                srSQL.Read()
                srSQL.Read()
                oGroup.Load(srSQL)
                srSQL.Close()
                oMemoryStream.Close()
                _group = oGroup
            End If
            _group._questions.Add(Me)
        End If
        PublicMethods.RestoreCultureInfo()
    End Sub

#End Region

#Region "Responses"

    Public Function AddResponder(ByVal sDeviceID As String) As TTResponder
        Dim oResponder As TTResponder
        oResponder = Parent.AddResponder(sDeviceID)
        Return oResponder
    End Function

#Region "Base"

    ''' <summary>
    ''' Detaches every response from its responder and re-keys the responses as "AnonymousGarbage1",
    ''' "AnonymousGarbage2", and so on, in the old key order, so no device ID remains in the
    ''' response list. The per-device history is cleared as well. Anonymous is set last and raises
    ''' its change notification. Afterwards the responses have no Responder, and anonymous branches
    ''' elsewhere avoid touching it.
    ''' </summary>
    Public Sub MakeAnonymous()
        Dim oResponse As TTResponse
        Dim iX As Integer = 0
        Dim oOld As SortedList(Of String, TTResponse)

        oOld = _responses
        _responses = New SortedList(Of String, TTResponse)
        For Each oResponse In oOld.Values
            If oResponse.Responder IsNot Nothing Then oResponse.Responder._responses.Remove(Key)
            oResponse.Responder = Nothing

            iX += 1
            _responses.Add("AnonymousGarbage" & CStr(iX), oResponse)
        Next
        oOld.Clear()
        _responseHistory.Clear()
        Anonymous = True

    End Sub

    ''' <summary>
    ''' Clears the responses, drops this question's Key from every responder's list, then removes
    ''' the question from the session's list and key lookup, from every version holding it and from
    ''' the current-question slot. QuestionRemoved is raised last, when the session no longer refers
    ''' to the question.
    ''' </summary>
    Public Overridable Sub Remove() Implements ITTQuestion.Remove
        Dim oResponder As TTResponder
        Dim oVersion As TTVersion

        _responses.Clear()

        For Each oResponder In Parent._responders.Values
            oResponder._responses.Remove(Key)
        Next

        Parent._questions.Remove(Me)
        Parent._questionsLookup.Remove(Key)
        For Each oVersion In Parent.Versions
            If oVersion.ContainsQuestion(Me) Then oVersion.Item(Key).Remove()
        Next
        If Parent.CurrentQuestion Is Me Then
            Parent.CurrentQuestion = Nothing
        End If

        Parent.RaiseQuestionRemoved(Me)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Source names that SaveStandards writes unchanged, in lower case; any other source is written
    ''' as "otherstandard".
    ''' </summary>
    Private categoryList As New List(Of String) From
            {"difficulty",
             "reference",
             "learningobjective",
             "nationalstandard",
             "statestandard",
             "localstandard",
             "otherstandard",
             "topic",
             "keywords",
             "miscellaneous",
             "notes"}

#Region "Scoring"

    ''' <summary>
    ''' Responses keyed by the normalized device ID, or by the synthetic keys from MakeAnonymous and
    ''' anonymous loading. The SortedList keeps them in key order, and that order fixes
    ''' Responses(index), saving and scoring.
    ''' </summary>
    Friend _responses As New SortedList(Of String, TTResponse)
#Disable Warning IDE1006 ' Naming Styles
    Friend _responseHistory As New SortedList(Of String, ResponseHistory)
#Enable Warning IDE1006 ' Naming Styles

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Friend Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Sets Asked and normalizes the device ID before any lookup. A repeat from a known device
    ''' returns Nothing when FirstResponseOnly is on, and nothing is recorded. Otherwise the repeat
    ''' goes into history, and a non-empty one overwrites the response's text and time and clears
    ''' Invalid. An empty repeat is kept in history only and returns the unchanged response. A first
    ''' submission creates the responder if needed and a new response linked both ways.
    ''' </summary>
    Public Overridable Function AddResponse(ByVal deviceID As String, ByVal response As String, ByVal timeStamp As Date) As TTResponse Implements ITTQuestion.AddResponse
        Asked = True

        deviceID = PublicMethods.LTrimZeros(deviceID)


        If _responses.ContainsKey(deviceID) Then
            If FirstResponseOnly Then
                Return Nothing
            Else
                AddResponseEntry(deviceID, response, timeStamp)
                'currently 'blank' responses are bogus - wouldn't save and cause lots of issues.  Will need to work around this when this feature is fully integrated
                If response <> String.Empty Then
                    Dim reponseObject As TTResponse = _responses.Item(deviceID)
                    reponseObject.Invalid = False
                    reponseObject.Response = response
                    reponseObject.Time = timeStamp
                    Return reponseObject
                Else
                    Return _responses.Item(deviceID)
                End If
            End If
        Else
            AddResponseEntry(deviceID, response, timeStamp)
            If Not Parent._responders.ContainsKey(deviceID) Then AddResponder(deviceID)
            Dim oReponse As TTResponse = GetNewResponseObject()
            oReponse.Responder = AddResponder(deviceID)
            oReponse.Question = Me
            oReponse.Response = response
            ' The responder side is keyed by this question's Key, which is what Remove and
            ' RemoveResponse look up.
            oReponse.Responder._responses.Add(Key, oReponse)
            oReponse.Time = timeStamp
            _responses.Add(deviceID, oReponse)
            Return oReponse
        End If
    End Function

    ''' <summary>
    ''' Handles a submission already judged invalid. The device ID is used as passed, without
    ''' LTrimZeros, so it matches stored keys only in normalized form. When FirstResponseOnly blocks
    ''' a repeat, the function returns Nothing. Otherwise the submission is recorded in history. If
    ''' the session allows invalid responses, a new or changed submission is stored with Invalid =
    ''' True and returned, and an identical repeat returns Nothing. If it does not, only the
    ''' responder is registered and Nothing is returned.
    ''' </summary>
    Protected Function DealWithInvalid(ByVal deviceID As String, ByVal response As String, ByVal timeStamp As Date) As TTResponse
        If _responses.ContainsKey(deviceID) AndAlso FirstResponseOnly Then
            ' do nothing
        Else
            AddResponseEntry(deviceID, response, timeStamp)
            If Parent.AllowInvalidResponses Then
                'need to add a response object
                If _responses.ContainsKey(deviceID) Then
                    Dim teResponse As TTResponse = _responses.Item(deviceID)
                    If teResponse.Response = response Then
                        'dupe, ignore (return nothing so we don't have to deal with it after the fact)
                        Return Nothing
                    Else
                        teResponse.Response = response
                        teResponse.Time = timeStamp
                        teResponse.Invalid = True
                        Return teResponse
                    End If
                Else
                    Dim oResponse As TTResponse = GetNewResponseObject()
                    oResponse.Responder = AddResponder(deviceID)
                    ' A Nothing responder leaves no response object, although the history entry
                    ' above is already recorded.
                    If oResponse.Responder Is Nothing Then
                        Return Nothing
                    Else
                        oResponse.Question = Me
                        oResponse.Response = response
                        oResponse.Time = timeStamp
                        _responses.Add(deviceID, oResponse)
                        oResponse.Responder._responses.Add(Key, oResponse)
                        oResponse.Invalid = True
                        Return oResponse
                    End If
                End If
            Else
                AddResponder(deviceID)
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Stores a response with no responder, no question link and no history entry, keyed by the ID
    ''' exactly as given. SortedList.Add throws ArgumentException if that key is already present.
    ''' </summary>
    Friend Function AddAnonymousResponse(ByVal sDeviceID As String, ByVal sResponse As String, ByVal dTime As Date) As TTResponse
        Dim oResponse As TTResponse

        oResponse = GetNewResponseObject()
        oResponse.Response = sResponse
        oResponse.Time = dTime
        _responses.Add(sDeviceID, oResponse)

        Return oResponse
    End Function

    'any special responses will require factory pattern, etc here....only thing we can control
    Protected Overridable Function GetNewResponseObject() As TTResponse
        ' The single creation point for response objects, so a derived question can return its own
        ' TTResponse subtype to AddResponse, DealWithInvalid and AddAnonymousResponse.
        Return New TTResponse
    End Function

    ''' <summary>
    ''' Drops the device's history even when it has no response. It then unlinks the response from
    ''' its responder, using the response's own Question.Key, before removing it here. Returns True
    ''' only when a response existed.
    ''' </summary>
    Public Overridable Function RemoveResponse(ByVal deviceID As String) As Boolean
        deviceID = PublicMethods.LTrimZeros(deviceID)

        If _responseHistory.ContainsKey(deviceID) Then
            _responseHistory.Remove(deviceID)
        End If

        If _responses.ContainsKey(deviceID) Then
            If _responses.Item(deviceID).Responder._responses.ContainsKey(_responses.Item(deviceID).Question.Key) Then
                _responses.Item(deviceID).Responder._responses.Remove(_responses.Item(deviceID).Question.Key)
            End If
            _responses.Remove(deviceID)
            Return True
        Else
            Return False
        End If
    End Function

    Public Overridable ReadOnly Property ResponseCount As Integer Implements ITTQuestion.ResponseCount
        Get
            Return _responses.Count
        End Get
    End Property

    Public Overridable ReadOnly Property Responses As IEnumerable(Of TTResponse)
        Get
            Return _responses.Values
        End Get
    End Property

    ''' <summary>
    ''' The index is the position in key order, not arrival order; an out-of-range index returns
    ''' Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property Responses(ByVal responseIndex As Integer) As TTResponse
        Get
            If responseIndex >= 0 And responseIndex < _responses.Count Then
                Return _responses.Values.Item(responseIndex)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property Responses(ByVal deviceID As String) As TTResponse
        Get
            ' Normalized the same way AddResponse stores keys, so "0012"-style and trimmed IDs
            ' find the same response.
            deviceID = PublicMethods.LTrimZeros(deviceID)
            If _responses.ContainsKey(deviceID) Then
                Return _responses.Item(deviceID)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Loops over a copy of the values, so the loop is unaffected if TTResponse.Remove changes
    ''' _responses. History is cleared afterwards.
    ''' </summary>
    Public Overridable Sub ClearResponses()
        Dim oList As New List(Of TTResponse)
        oList.AddRange(_responses.Values)
        For Each tr In oList
            tr.Remove()
        Next

        _responseHistory.Clear()
    End Sub

    Protected _scoringInfo As TTScoringInfo

    ''' <summary>
    ''' Nothing is ignored, so this cannot clear a wager; assigning the Wager property can.
    ''' </summary>
    Public Sub SetWager(ByVal oWager As TTWager)
        If oWager IsNot Nothing Then _Wager = oWager
    End Sub

    ''' <summary>
    ''' An invalid response gets NoValue and 0 points. With a wager, scoring is handed entirely to
    ''' the wager and speed scoring is skipped. Otherwise InternalScore runs, and its return value
    ''' is not used here. With speed scoring, _points is then scaled by the share of the question
    ''' window still left when the response arrived.
    ''' </summary>
    Public Sub Score(ByVal oResponse As TTResponse) Implements ITTQuestion.Score
        If oResponse IsNot Nothing Then
            'check for Invalid
            If oResponse.Invalid Then
                oResponse.State = TTValueType.NoValue
                oResponse._points = 0
                Exit Sub
            End If

            'check for wagering
            If _Wager IsNot Nothing Then
                Wager.Score(oResponse)
            Else
                'do our thing
                InternalScore(oResponse)
                If ScoringInfo.SpeedScoring Then
                    ' Example: start at 0 s, end at 10 s, response at 2.5 s gives a factor of (10
                    ' − 2.5) / 10 = 0.75, so 4 points become 3. A response at the start keeps full
                    ' points; one at the end gets 0.
                    oResponse._points *= ((_endTime - oResponse.Time).TotalMilliseconds / (_endTime - _startTime).TotalMilliseconds)
                End If
            End If
        End If
    End Sub

    Friend MustOverride Function InternalScore(ByVal response As TTResponse) As Double

    Public Overridable Sub Score() Implements ITTQuestion.Score
        For Each r As TTResponse In _responses.Values
            Score(r)
        Next
    End Sub

    Friend _scored As Boolean = False

    ''' <summary>
    ''' Counts responses whose State is Correct after scoring. Calling it also sets _scored,
    ''' including when PercentCorrect calls it.
    ''' </summary>
    Public Overridable Function TotalCorrect() As Integer Implements ITTQuestion.TotalCorrect
        Dim total As Integer = 0
        For Each r As TTResponse In _responses.Values
            If r.State = TTValueType.Correct Then
                total += 1
            End If
        Next
        _scored = True
        Return total
    End Function

    ''' <summary>
    ''' Returns a fraction, not a percentage: 3 correct out of 4 responses gives 0.75. With no
    ''' responses it returns 0 without calling TotalCorrect.
    ''' </summary>
    Public Overridable Function PercentCorrect() As Double Implements ITTQuestion.PercentCorrect
        If _responses.Count > 0 Then
            Return CDbl(TotalCorrect() / _responses.Count)
        Else
            Return 0
        End If
    End Function

    Public Overridable ReadOnly Property IsGraded As Boolean Implements ITTQuestion.IsGraded
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Ranks responders by the seconds from StartTime to their response, held in Count: a response
    ''' 2.5 s after the start gives 2.5. bCorrectOnly filters only when the question is graded.
    ''' Results are sorted with TTResultComparer, reversed, trimmed to top entries and stored under
    ''' keys from "10001" upward.
    ''' </summary>
    Public Function GetFastestResponders2(ByVal top As Integer, ByVal bCorrectOnly As Boolean, ByVal iParticipantDisplay As Integer) As TTResults
        Dim l As New List(Of TTResult)
        Dim rank As Integer = 1
        Dim r As New TTResults

        r.Title = My.Resources.Localization.ParticipantLeaderboard
        r.IsCaseSensitive = False
        Dim result As TTResult

        l.Clear()
        For Each oResponse In _responses.Values
            If bCorrectOnly = False OrElse IsGraded = False OrElse oResponse.State = TTValueType.Correct Then
                result = New TTResult(oResponse.Responder.Participant.GrabDisplayString(iParticipantDisplay), Nothing, 0.0)
                result.Count = (oResponse.Time - _startTime).TotalMilliseconds / 1000.0
                l.Add(result)
            End If
        Next
        l.Sort(New TTResult.TTResultComparer)
        l.Reverse()
        'trim list
        Do While l.Count > top
            l.RemoveAt(top)
        Loop

        ' Keys start at 10001, so up to 89,999 results all have five digits, and their text order
        ' matches their rank order.
        rank = 10000
        For Each result In l
            rank += 1
            r.AddResult(CStr(rank), result)
        Next

        ' Participants is the session list size, while Responders and Responses both report this
        ' question's response count.
        r.Participants = Parent.ParticipantList.Count
        r.Responders = _responses.Count
        r.Responses = _responses.Count

        Return r
    End Function

    ''' <summary>
    ''' Fills parallel arrays of times and device IDs, one slot per response in key order. On a
    ''' graded question, correctRespondersOnly keeps only responses with positive points; on an
    ''' ungraded question it has no effect. Responses with empty text leave their slot at the
    ''' defaults, a MinValue time and a Nothing ID.
    ''' </summary>
    Public Overridable Function GetFastestResponders(Optional correctRespondersOnly As Boolean = True) As List(Of TTParticipant)
        '.Net does this sniff much better than the legacy code on performance (by a factor of 10, due to the array constraints)
        Dim IDTable() As String

        Dim TimeTable() As Date

        Dim l As New List(Of TTParticipant)

        ReDim IDTable(0 To ResponseCount - 1)
        ReDim TimeTable(0 To ResponseCount - 1)

        If IsGraded Then
            'continue to ingnore blank responses - with the current user interface, these responses are garbage 
            'currently they will cause crashes, etc, just too many subs and functions to vet.  just throw them away for now
            For i As Integer = 0 To ResponseCount - 1
                If Responses(i).Response <> String.Empty Then
                    If Not correctRespondersOnly OrElse Responses(i).Points > 0 Then
                        TimeTable(i) = Responses(i).Time
                        IDTable(i) = Responses(i).Responder.DeviceID
                    Else
                        TimeTable(i) = Nothing
                        IDTable(i) = Nothing
                    End If
                End If
            Next
        Else
            For i As Integer = 0 To ResponseCount - 1
                If Responses(i).Response <> String.Empty Then
                    TimeTable(i) = Responses(i).Time
                    If Anonymous Then
                        IDTable(i) = String.Empty
                    Else
                        IDTable(i) = Responses(i).Responder.DeviceID
                    End If
                End If
            Next
        End If
        'sort the times and IDs

        Array.Sort(TimeTable, IDTable)

        ' Array.Sort has ordered TimeTable and moved each IDTable entry with its time, so the
        ' earliest response comes first. Unset slots keep Date's default time and are skipped
        ' because their ID is Nothing. In anonymous mode the IDs are String.Empty rather than
        ' Nothing, so every non-blank response is kept and the participant is taken by position i.
        If Anonymous Then
            For i As Integer = 0 To IDTable.Length - 1
                If IDTable(i) IsNot Nothing Then l.Add(Parent.ParticipantList.Participants(i))
            Next
        Else
            For i As Integer = 0 To IDTable.Length - 1
                If IDTable(i) IsNot Nothing Then l.Add(Parent.ParticipantList.Participants(IDTable(i)))
            Next
        End If
        Return l
    End Function

    ''' <summary>
    ''' Scores each response by its Points and sorts with TTResultComparer, without the reversal
    ''' used in GetFastestResponders2. The list is trimmed to top and keyed from "10001" as there.
    ''' Every response is included, so each one needs a responder with a participant.
    ''' </summary>
    Public Function GetParticipantLeaderboard(ByVal top As Integer, ByVal iParticipantDisplay As Integer) As TTResults
        Dim l As New List(Of TTResult)
        Dim rank As Integer = 1
        Dim r As New TTResults

        r.Title = My.Resources.Localization.ParticipantLeaderboard
        r.IsCaseSensitive = False
        Dim result As TTResult

        l.Clear()
        For Each oResponse In _responses.Values
            result = New TTResult(oResponse.Responder.Participant.GrabDisplayString(iParticipantDisplay), Nothing, 0.0)
            result.Count = oResponse.Points
            l.Add(result)
        Next
        l.Sort(New TTResult.TTResultComparer)
        'trim list
        Do While l.Count > top
            l.RemoveAt(top)
        Loop

        rank = 10000
        For Each result In l
            rank += 1
            r.AddResult(CStr(rank), result)
        Next

        r.Participants = Parent.ParticipantList.Count
        r.Responders = _responses.Count
        r.Responses = _responses.Count

        Return r

    End Function

    ''' <summary>
    ''' Builds the teams from the session, scores each with TeamScoreForQuestion and passes
    ''' includeNonResponders through. Teams below 1 point are dropped unless
    ''' includePointsLessThanOne is True. All three count fields report the number of teams built,
    ''' before that filter and the trimming.
    ''' </summary>
    Public Function GetTeamLeaderboard(ByVal top As Integer, Optional includePointsLessThanOne As Boolean = True, Optional ByVal includeNonResponders As Boolean = False) As TTResults
        Dim l As New List(Of TTResult)
        Dim rank As Integer = 1
        Dim r As New TTResults
        Dim teams As Dictionary(Of String, TTTeam)

        r.Title = My.Resources.Localization.TeamLeaderboard
        r.IsCaseSensitive = False
        Dim result As TTResult

        l.Clear()
        teams = Parent.BuildTeams
        For Each tt As TTTeam In teams.Values
            result = New TTResult(tt.TeamName, Nothing, 0.0)
            result.Count = tt.TeamScoreForQuestion(Me, includeNonResponders)
            If (includePointsLessThanOne = True OrElse result.Count >= 1) Then
                l.Add(result)
            End If
        Next
        l.Sort(New TTResult.TTResultComparer)
        'trim list
        Do While l.Count > top
            l.RemoveAt(top)
        Loop

        rank = 10000
        For Each result In l
            rank += 1
            r.AddResult(CStr(rank), result)
        Next

        r.Participants = teams.Count
        r.Responders = teams.Count
        r.Responses = teams.Count

        Return r

    End Function

    ''' <summary>
    ''' Takes each team's MVP for this question. The point filter tests the participant's
    ''' RunningPoints, but Count shows the points read from p.Responses with CInt(Key). Key must
    ''' therefore convert to Integer, which keys from the constructor's session counter do.
    ''' </summary>
    Public Function GetTeamMVP(ByVal top As Integer, ByVal iParticipantDisplay As Integer, Optional includePointsLessThanOne As Boolean = True) As TTResults
        Dim l As New List(Of TTResult)
        Dim rank As Integer = 1
        Dim r As New TTResults
        Dim teams As Dictionary(Of String, TTTeam)
        Dim p As TTParticipant

        r.Title = My.Resources.Localization.TeamMVP
        r.IsCaseSensitive = False
        Dim result As TTResult

        l.Clear()

        teams = Parent.BuildTeams
        For Each tt As TTTeam In teams.Values
            p = tt.GetTeamMVP(Me)
            If p IsNot Nothing Then
                If includePointsLessThanOne = True OrElse p.RunningPoints >= 1 Then
                    result = New TTResult(p.GrabDisplayString(iParticipantDisplay), Nothing, 0.0)
                    result.SecondaryName = tt.TeamName
                    result.Count = p.Responses(CInt(Key)).Points
                    l.Add(result)
                End If
            End If
        Next
        l.Sort(New TTResult.TTResultComparer)
        'trim list
        Do While l.Count > top
            l.RemoveAt(top)
        Loop

        rank = 10000
        For Each result In l
            rank += 1
            r.AddResult(CStr(rank), result)
        Next

        r.Participants = teams.Count
        ' Participants counts teams, while Responders and Responses count this question's
        ' responses.
        r.Responders = _responses.Count
        r.Responses = _responses.Count

        Return r

    End Function

#End Region

#Region "Load / Save"

    ''' <summary>
    ''' Reads the one child element at the reader's current position and returns True in every case.
    ''' Elements it does not recognize go to DestroyUnknownNode rather than being kept.
    ''' </summary>
    Protected Overridable Function LoadChild(ByVal srData As XmlReader) As Boolean
        Select Case srData.Name
            Case "guid"
                GUID = New Guid(XMLMethods.ReadXMLString(srData))
            Case "repollguid"
                RepollGUID = New Guid(XMLMethods.ReadXMLString(srData))
            Case "sourceid"
                _SourceID = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
            Case "questiontext"
                Text = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
            Case "questiontexthtml"
                HTML = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
            Case "rationale"
                LoadRationale(srData)
            Case "starttime"
                StartTime = XMLMethods.ReadXMLDate(srData)
            Case "endtime"
                EndTime = XMLMethods.ReadXMLDate(srData)
            Case "elapsedtime" 'legacy functions to be removed eventually
                Try
                    ' SaveChildren writes elapsedtime after starttime, so this recomputes EndTime
                    ' from the StartTime already loaded. If the value cannot be read, EndTime
                    ' becomes StartTime plus 60 seconds.
                    EndTime = StartTime.AddMilliseconds(XMLMethods.ReadXMLLong(srData))
                Catch ex As Exception
                    EndTime = StartTime.AddSeconds(60)
                End Try
            Case "demographic"
                ' GroupAssignment ignores writes while Team is True, so the order of "demographic"
                ' and "team" in the file decides the result.
                GroupAssignment = XMLMethods.ReadXMLBoolean(srData)
            Case "team"
                Team = XMLMethods.ReadXMLBoolean(srData)
            Case "speedscoring"
                ScoringInfo.SpeedScoring = XMLMethods.ReadXMLBoolean(srData)
            Case "picture"
                Picture = XMLMethods.ReadXMLBoolean(srData)
            Case "anonymous"
                ' Writes the field directly, so loading raises no PropertyChanged for Anonymous.
                _anonymous = XMLMethods.ReadXMLBoolean(srData)
            Case "correctanswerindicator"
                UseCorrectAnswerIndicator = XMLMethods.ReadXMLBoolean(srData)
            Case "countdowntimer"
                CountdownTimer = XMLMethods.ReadXMLBoolean(srData)
            Case "countdowntime"
                CountdownTime = XMLMethods.ReadXMLInteger(srData)
            Case "correctvalue"
                ScoringInfo.Correct = XMLMethods.ReadXMLDouble(srData)
            Case "incorrectvalue"
                ScoringInfo.Incorrect = XMLMethods.ReadXMLDouble(srData)
            Case "responsehistory"
                LoadResponseHistory(srData)
            Case "metadata" 'interim only (6.1)
                LoadMetaData(srData)
            Case "files"
                LoadFiles(srData)
            Case "standards"
                LoadStandards(srData)
            Case "responses"
                LoadResponses(srData)
            Case "wagering"
                ' The loaded wager is bound back to this question, and Score later hands responses
                ' to it.
                Wager = TTWager.LoadWager(srData)
                Wager.SetQuestion(Me)
            Case "firstresponseonly"
                FirstResponseOnly = XMLMethods.ReadXMLBoolean(srData)
            Case "showresults"
                ShowResults = XMLMethods.ReadXMLBoolean(srData)
            Case "responsegrid"
                ' The stored integer is converted implicitly to TTResponseGrid.
                ResponseGrid = XMLMethods.ReadXMLInteger(srData)
            Case Else
                XMLMethods.DestroyUnknownNode(srData)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Reads a metadata block in which each entry yields both a standard and a property. Source or
    ''' key supplies the standard source and the property key; text or value supplies the standard
    ''' name and the property value. Existing properties are cleared first. A standard is added only
    ''' if Standards does not already contain it, and a repeated key keeps the last value. Fields
    ''' are not reset between entries, so a missing one carries over.
    ''' </summary>
    Private Sub LoadMetaDataAndStandards(ByVal srData As XmlReader)
        Dim standard As TTStandard = Nothing
        Dim standardID As String = String.Empty
        Dim standardName As String = String.Empty
        Dim standardSource As String = String.Empty
        Dim entryKey As String = String.Empty
        Dim value As String = Nothing
        Dim standardStart As Boolean = False
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)

        _properties.Clear()

        Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "metadata"
            Select Case srData.Name
                Case "entry"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        standard = New TTStandard(standardID, standardName, "")
                        ' An empty source falls back to TTStandard.Custom.
                        If standardSource = String.Empty Then standardSource = TTStandard.Custom
                        standard.Source = standardSource
                        If Not Me.Standards.Contains(standard) Then Me.Standards.Add(standard)
                        If Not _properties.ContainsKey(entryKey) Then _properties.Add(entryKey, value) Else _properties.Item(entryKey) = value
                        entryKey = String.Empty
                    Else
                        'start
                        entryKey = String.Empty
                    End If
                    srData.Read()
                    standardSource = String.Empty
                Case "guid"
                    standardID = XMLMethods.ReadXMLString(srData)
                Case "source", "key"
                    standardSource = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                    entryKey = PublicMethods.LTrimZeros(standardSource)
                Case "text", "value"
                    standardName = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                    value = standardName
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    ''' <summary>
    ''' Writes the shared child elements that LoadChild reads back. With bQuestionList True, the
    ''' start, end and elapsed times are left out, so a copy made by ExactCopyQuestion keeps its own
    ''' times. countdowntime is written only when positive, so a zero time reloads as the default 0.
    ''' </summary>
    Protected Sub SaveChildren(ByRef xWriter As XmlWriter, Optional bQuestionList As Boolean = False)
        '8.0 - Changed to putting mtext right after text key
        XMLMethods.SimpleNode(xWriter, "guid", PublicMethods.ShowGUID(GUID))
        XMLMethods.SimpleNode(xWriter, "repollguid", PublicMethods.ShowGUID(RepollGUID))
        XMLMethods.SimpleNode(xWriter, "sourceid", SourceID)
        XMLMethods.ConditionalNode(xWriter, "readonly", False)
        XMLMethods.SimpleNode(xWriter, "questiontext", XMLMethods.XMLEscape(_text))
        XMLMethods.ConditionalNode(xWriter, "questiontexthtml", XMLMethods.XMLEscape(_html))
        xWriter.WriteStartElement("rationale")
        XMLMethods.SimpleNode(xWriter, "rationaletext", XMLMethods.XMLEscape(_textRationale))
        XMLMethods.ConditionalNode(xWriter, "rationalehtml", XMLMethods.XMLEscape(_htmlRationale))
        If _filesRationale.Count > 0 Then SaveFiles(xWriter, _filesRationale)
        xWriter.WriteEndElement()
        If bQuestionList = False Then
            XMLMethods.SimpleNode(xWriter, "starttime", XMLMethods.WriteXMLDate(Me.StartTime))
            XMLMethods.SimpleNode(xWriter, "endtime", XMLMethods.WriteXMLDate(Me.EndTime))
            ' Milliseconds from StartTime to EndTime, converted with CLng, which rounds to the
            ' nearest whole millisecond.
            XMLMethods.SimpleNode(xWriter, "elapsedtime", CStr(CLng((EndTime - StartTime).TotalMilliseconds)))
        End If
        XMLMethods.ConditionalNode(xWriter, "anonymous", _anonymous)
        XMLMethods.SimpleNode(xWriter, "showresults", CStr(_showResults))
        XMLMethods.ConditionalNode(xWriter, "firstresponseonly", FirstResponseOnly)
        XMLMethods.SimpleNode(xWriter, "responsegrid", _responseGrid)
        XMLMethods.SimpleNode(xWriter, "countdowntimer", CStr(CountdownTimer))
        If CountdownTime > 0 Then
            XMLMethods.SimpleNode(xWriter, "countdowntime", _countdownTime)
        End If
    End Sub

    ''' <summary>
    ''' Each closing standard tag appends a TTStandard from the guid, text and source read since the
    ''' last one, with no duplicate check; an empty source becomes TTStandard.Custom. Only source is
    ''' reset between standards, so a standard without guid or text reuses the previous one's
    ''' values.
    ''' </summary>
    Protected Sub LoadStandards(ByVal srData As XmlReader)
        Dim standard As TTStandard = Nothing
        Dim standardID As String = String.Empty
        Dim standardName As String = String.Empty
        Dim standardSource As String = String.Empty
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)

        Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "standards"
            Select Case srData.Name
                Case "standard"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        standard = New TTStandard(standardID, standardName, "")
                        Standards.Add(standard)
                        If standardSource = String.Empty Then standardSource = TTStandard.Custom
                        standard.Source = standardSource
                    End If
                    srData.Read()
                    standardSource = String.Empty
                Case "guid"
                    standardID = XMLMethods.ReadXMLString(srData)
                Case "source"
                    standardSource = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "text"
                    standardName = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    Protected Sub SaveStandards(ByVal xWriter As XmlWriter)
        xWriter.WriteStartElement("standards")
        For Each s As TTStandard In Standards
            xWriter.WriteStartElement("standard")
            ' Sources are lower-cased and kept only if they appear in categoryList. "Topic" is
            ' saved as "topic", while any source outside the list is saved as "otherstandard" and
            ' loses its name on reload.
            XMLMethods.SimpleNode(xWriter, "source", IIf(categoryList.Contains(s.Source.ToLower), s.Source.ToLower, "otherstandard"))
            XMLMethods.SimpleNode(xWriter, "guid", s.ID)
            XMLMethods.SimpleNode(xWriter, "text", s.Text)
            xWriter.WriteEndElement()
        Next
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' An empty files element is consumed by one Read. Otherwise each closing file tag adds the
    ''' last path read. path is not reset, so a file element without a path repeats the previous
    ''' path, and the duplicate check then drops it. rationale sends paths to the rationale list.
    ''' </summary>
    Protected Sub LoadFiles(ByVal srData As XmlReader, Optional ByVal rationale As Boolean = False)
        Dim path As String = String.Empty
        If srData.IsEmptyElement Then
            srData.Read()
        Else
            srData.Read()
            XMLMethods.EatWhiteSpace(srData)
            Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "files"
                Select Case srData.Name
                    Case "file"
                        If srData.NodeType = XmlNodeType.EndElement Then
                            ' AddFile and AddRationaleFile skip paths already in the list, so
                            ' repeated file elements are kept only once.
                            If rationale Then AddRationaleFile(path) Else AddFile(path)
                        End If
                        srData.Read()
                    Case "path"
                        path = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                    Case Else
                        XMLMethods.DestroyUnknownNode(srData)
                End Select
                XMLMethods.EatWhiteSpace(srData)
            Loop
            srData.Read()
        End If
    End Sub

    Protected Sub SaveFiles(ByVal xWriter As XmlWriter, ByVal oRelatedFiles As List(Of String))
        xWriter.WriteStartElement("files")
        For Each path As String In oRelatedFiles
            xWriter.WriteStartElement("file")
            XMLMethods.SimpleNode(xWriter, "path", path)
            xWriter.WriteEndElement()
        Next
        xWriter.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Each closing response tag stores the values read since the last one, and only rawResponse is
    ''' reset between responses. Times are StartTime plus the stored milliseconds, so StartTime must
    ''' already be loaded. Anonymous questions use AddAnonymousResponse with the stored ID as key.
    ''' Others go through AddResponse, which rebuilds responders and may return Nothing for a repeat
    ''' under FirstResponseOnly. AddResponse also adds history, which LoadResponseHistory clears, so
    ''' element order affects the final history.
    ''' </summary>
    Protected Sub LoadResponses(ByVal srData As XmlReader)
        Dim stringResponse As String = String.Empty
        Dim deviceID As String = String.Empty
        Dim rawResponse As String = Nothing
        Dim responseTime As Date
        srData.Read()
        XMLMethods.EatWhiteSpace(srData)
        Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "responses"
            Select Case srData.Name
                Case "response"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        Dim lResponse As TTResponse
                        If Anonymous Then
                            lResponse = AddAnonymousResponse(deviceID, stringResponse, responseTime)
                        Else
                            lResponse = AddResponse(deviceID, stringResponse, responseTime)
                        End If
                        If lResponse IsNot Nothing Then lResponse._rawResponse = rawResponse
                        rawResponse = Nothing
                    End If
                    srData.Read()
                Case "deviceid"
                    deviceID = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "elapsed"
                    responseTime = StartTime.AddMilliseconds(XMLMethods.ReadXMLDouble(srData))
                Case "responsestring"
                    stringResponse = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "rawresponse"
                    rawResponse = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        Loop
        srData.Read()
    End Sub

    Protected Sub SaveResponses(ByRef xWriter As XmlWriter)
        If ResponseCount > 0 Then
            xWriter.WriteStartElement("responses")
            Dim iTemp As Integer
            iTemp = 0
            For Each oResponse As TTResponse In _responses.Values
                iTemp += 1
                xWriter.WriteStartElement("response")
                ' An anonymous question writes a running number 1, 2, 3, and so on. An anonymous
                ' session writes each responder's AnonymousID. Otherwise the real device ID is
                ' written.
                If Anonymous Then
                    XMLMethods.SimpleNode(xWriter, "deviceid", CStr(iTemp))
                ElseIf Parent.IsAnonymous Then
                    XMLMethods.SimpleNode(xWriter, "deviceid", oResponse.Responder.AnonymousID)
                Else
                    XMLMethods.SimpleNode(xWriter, "deviceid", oResponse.Responder.DeviceID)
                End If

                ' Milliseconds from StartTime, rounded down, which LoadResponses adds back to
                ' StartTime.
                XMLMethods.SimpleNode(xWriter, "elapsed", CLng(Math.Floor((oResponse.Time - _startTime).TotalMilliseconds)))
                XMLMethods.SimpleNode(xWriter, "responsestring", oResponse.StoredResponse)
                XMLMethods.ConditionalNode(xWriter, "rawresponse", oResponse._rawResponse)
                xWriter.WriteEndElement()
            Next
            xWriter.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Replaces all metadata. The list is cleared, then each entry's key, normalized with
    ''' LTrimZeros but not upper-cased, is stored with its value, and a repeated key keeps the last
    ''' value. value is not reset between entries, so an entry with no value reuses the previous
    ''' one.
    ''' </summary>
    Protected Sub LoadMetaData(ByVal srData As XmlReader)
        Dim entryKey As String = String.Empty
        Dim value As String = Nothing

        srData.Read()
        XMLMethods.EatWhiteSpace(srData)

        _properties.Clear()

        Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "metadata"
            Select Case srData.Name
                Case "entry"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        If Not _properties.ContainsKey(entryKey) Then _properties.Add(entryKey, value) Else _properties.Item(entryKey) = value
                        entryKey = String.Empty
                    ElseIf srData.NodeType = XmlNodeType.Element Then
                        'start
                        entryKey = String.Empty
                    End If
                    srData.Read()
                Case "key"
                    entryKey = PublicMethods.LTrimZeros(XMLMethods.ReadXMLString(srData))
                Case "value"
                    value = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        Loop

        srData.Read()
    End Sub

    ''' <summary>
    ''' Clears the history and re-adds each response through AddResponseEntry, so the same ID
    ''' normalization and per-device grouping apply. A response read while the current entry has no
    ''' deviceid is skipped. Times are rebuilt from StartTime plus the stored milliseconds. The
    ''' wrapping responses element is only stepped over, whether opening or closing.
    ''' </summary>
    Protected Sub LoadResponseHistory(ByVal srData As XmlReader)
        Dim deviceID As String = String.Empty
        Dim timestamp As Date = Nothing
        Dim response As String = Nothing

        srData.Read()
        XMLMethods.EatWhiteSpace(srData)

        _responseHistory.Clear()

        Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "responsehistory"
            Select Case srData.Name
                Case "entry"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        deviceID = String.Empty
                    ElseIf srData.NodeType = XmlNodeType.Element Then
                        'start
                        deviceID = String.Empty
                    End If
                    srData.Read()
                Case "responses" 'do nothing here
                    srData.Read()
                Case "response"
                    If srData.NodeType = XmlNodeType.EndElement Then
                        If deviceID <> String.Empty Then AddResponseEntry(deviceID, response, timestamp)
                        timestamp = Nothing
                        response = Nothing
                    End If
                    srData.Read()
                Case "deviceid"
                    deviceID = PublicMethods.LTrimZeros(XMLMethods.ReadXMLString(srData))
                Case "elapsed"
                    timestamp = StartTime.AddMilliseconds(XMLMethods.ReadXMLDouble(srData))
                Case "responsestring"
                    response = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case Else
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        Loop

        srData.Read()
    End Sub

    Protected Overridable Sub SaveMetadata(ByRef xWriter As XmlWriter)
        'metadata is an unknown entity from the model's perspective
        If _properties.Count > 0 Then
            Dim entryKey As String
            ' One entry per key, in the SortedList's key order; nothing is written when there are
            ' no entries.
            xWriter.WriteStartElement("metadata")
            For Each entryKey In _properties.Keys
                xWriter.WriteStartElement("entry")
                XMLMethods.SimpleNode(xWriter, "key", entryKey)
                XMLMethods.SimpleNode(xWriter, "value", _properties.Item(entryKey))
                xWriter.WriteEndElement()
            Next
            xWriter.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' An anonymous question writes a running number instead of the device ID, matching
    ''' SaveResponses. Each device's submissions are written in the order its history queue returns
    ''' them, as milliseconds from StartTime rounded down.
    ''' </summary>
    Protected Overridable Sub SaveResponseHistory(ByRef xWriter As XmlWriter)
        If _responseHistory.Count > 0 Then
            Dim historyEntry As ResponseHistory
            Dim i As Integer
            xWriter.WriteStartElement("responsehistory")
            For Each historyEntry In _responseHistory.Values
                Dim historyResponse As ResponseEntry
                i += 1
                xWriter.WriteStartElement("entry")
                If Anonymous Then
                    XMLMethods.SimpleNode(xWriter, "deviceid", CStr(i))
                Else
                    XMLMethods.SimpleNode(xWriter, "deviceid", historyEntry.DeviceID)
                End If
                xWriter.WriteStartElement("responses")
                For Each historyResponse In historyEntry.q
                    xWriter.WriteStartElement("response")
                    XMLMethods.SimpleNode(xWriter, "elapsed", CLng(Math.Floor((historyResponse._time - StartTime).TotalMilliseconds)))
                    XMLMethods.SimpleNode(xWriter, "responsestring", historyResponse._response)
                    xWriter.WriteEndElement()
                Next
                xWriter.WriteEndElement()
                xWriter.WriteEndElement()
            Next
            xWriter.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Each element read leaves the reader on the next node, so only other nodes are stepped
    ''' over, up to the closing rationale tag.
    ''' </summary>
    Protected Sub LoadRationale(ByVal srData As XmlReader)
        srData.Read()
        Do Until srData.NodeType = XmlNodeType.EndElement AndAlso srData.Name = "rationale"
            Select Case srData.Name
                Case "rationaletext"
                    TextRationale = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "rationalehtml"
                    HTMLRationale = XMLMethods.XMLUnEscape(XMLMethods.ReadXMLString(srData))
                Case "files"
                    LoadFiles(srData, True)
                Case Else
                    srData.Read()
            End Select
        Loop
        ' A missing or "0" HTML rationale is filled from the plain-text rationale, so after
        ' loading HTMLRationale has content whenever TextRationale does.
        If TextRationale <> "" And (HTMLRationale = "" Or HTMLRationale = String.Empty Or HTMLRationale = "0") Then HTMLRationale = TextRationale
        srData.Read()
    End Sub

    Protected Overridable Sub SaveWager(ByRef xWriter As XmlWriter)
        ' Writes nothing when no wager is set.
        If _Wager IsNot Nothing Then _Wager.Save(xWriter)
    End Sub

#End Region

End Class
