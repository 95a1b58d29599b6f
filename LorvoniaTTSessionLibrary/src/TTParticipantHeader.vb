''' <summary>
''' Describes one participant column: its field name, whether it is a standard, group or team
''' column, read-only and hidden flags, and a list of distinct choices. DisplayName maps known
''' lower-case field names to localized header text and passes any other name through unchanged.
''' </summary>
Public Class TTParticipantHeader
    Public Name As String
    Friend _group As Boolean = False
    Friend _team As Boolean = False
    Friend _standard As Boolean = False
    Friend _choices As New List(Of String)

    Public Property IsReadOnly As Boolean = False
    Public Property IsHidden As Boolean = False
    ''' <summary>
    ''' Ignores text already present, by exact string equality, so choices stay distinct and in
    ''' insertion order.
    ''' </summary>
    Public Sub AddChoice(sText As String)
        If Not _choices.Contains(sText) Then
            _choices.Add(sText)
        End If
    End Sub
    Public ReadOnly Property ChoiceCount As Integer
        Get
            Return _choices.Count
        End Get
    End Property
    ''' <summary>
    ''' Index is zero-based up to ChoiceCount - 1; the list throws outside that range.
    ''' </summary>
    Default Public ReadOnly Property Choice(index As Integer) As String
        Get
            Return _choices(index)
        End Get
    End Property
    Public ReadOnly Property Standard() As Boolean
        Get
            Return _standard
        End Get
    End Property
    Public ReadOnly Property Group() As Boolean
        Get
            Return _group
        End Get
    End Property

    Public ReadOnly Property Team() As Boolean
        Get
            Return _team
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String
        Get
            Return LookupDisplayHeader(Name)
        End Get
    End Property

    '
    ' Converts the Name of a fieldname to a display name.
    ' ie Firstname => First Name
    '
    Public Shared Function LookupDisplayHeader(headerName As String) As String
        ' Matching is exact and case-sensitive, so only these lower-case keys are translated; any
        ' other name, such as a custom field, is returned as given.
        Select Case headerName
            Case "deviceid"
                headerName = My.Resources.Localization.DeviceIdHeader
            Case "lastname"
                headerName = My.Resources.Localization.LastNameHeader
            Case "firstname"
                headerName = My.Resources.Localization.FirstNameHeader
            Case "userid"
                headerName = My.Resources.Localization.UserIdHeader
            Case "initialpoints"
                headerName = My.Resources.Localization.InitialPointsHeader
            Case "email"
                headerName = My.Resources.Localization.EmailHeader
            Case "votingweight"
                headerName = My.Resources.Localization.VotingWeightHeader
            Case "activelicense"
                headerName = My.Resources.Localization.LicenseStatus
            Case "licenseexpiration"
                headerName = My.Resources.Localization.Expiration
            Case "lmsid"
                headerName = My.Resources.Localization.LMS_ID
            Case "lmsusername"
                headerName = My.Resources.Localization.LMS_Username
        End Select
        Return headerName
    End Function

    ''' <summary>
    ''' The header counts as standard when LookupFieldName recognizes the name; the checked argument
    ''' sets Team, not a separate flag.
    ''' </summary>
    Public Sub New(newName As String, Optional ByVal group As Boolean = False, Optional checked As Boolean = False)
        If LookupFieldName(newName) <> StandardParticipantField.Undefined Then
            _standard = True
        End If
        Name = newName
        _group = group
        _team = checked
    End Sub


End Class
