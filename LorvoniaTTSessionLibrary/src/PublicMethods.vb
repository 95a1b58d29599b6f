Imports System.Globalization
Imports System.Threading

''' <summary>
''' Helpers the session files share: device-ID and GUID forms as they are written, and the fixed
''' culture under which files are read and written.
''' </summary>
Public Module PublicMethods
    <ThreadStatic> Private _savedCulture As CultureInfo
    <ThreadStatic> Private _cultureDepth As Integer

    ''' <summary>
    ''' Device IDs are keyed without leading zeros, so "007" and "7" are one device; a value of
    ''' zeros only keeps one "0".
    ''' </summary>
    Public Function LTrimZeros(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim trimmed As String = value.TrimStart("0"c)
        Return If(trimmed.Length = 0, "0", trimmed)
    End Function

    ''' <summary>
    ''' The form of a GUID in the files: 32 upper-case hex digits without dashes (as the question
    ''' models of ValvoTia write it).
    ''' </summary>
    Public Function ShowGUID(value As Guid) As String
        Return value.ToString("N").ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Switches the thread to the invariant culture so numbers and dates are written and read in
    ''' one format; calls nest, and the outermost RestoreCultureInfo brings the user's culture back.
    ''' </summary>
    Public Sub SetCultureInfo()
        If _cultureDepth = 0 Then
            _savedCulture = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        End If
        _cultureDepth += 1
    End Sub

    Public Sub RestoreCultureInfo()
        If _cultureDepth = 0 Then Exit Sub
        _cultureDepth -= 1
        If _cultureDepth = 0 Then Thread.CurrentThread.CurrentCulture = _savedCulture
    End Sub
End Module

''' <summary>
''' The standard participant-list fields, in the order of Common.FieldName.
''' </summary>
Public Enum StandardParticipantField
    Undefined = 0
    FirstName = 1
    LastName = 2
    VotingWeight = 3
    InitialPoints = 4
    UserId = 5
    DeviceId = 6
    Email = 7
    LorvoniaId = 8
    LmsId = 9
    ActiveLicense = 10
    LicenseExpiration = 11
End Enum
