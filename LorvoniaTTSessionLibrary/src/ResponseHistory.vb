Imports System.Collections.Generic

''' <summary>
''' Container class to hold a single response
''' </summary>
Public Class ResponseEntry
    ''' <summary>
    ''' The fields are Friend so code in this assembly can change them. Outside code sees only
    ''' the read-only properties.
    ''' </summary>
    Friend _response As String
    Friend _time As Date

    ''' <summary>
    ''' Gets the response made by the student
    ''' </summary>
    ''' <value>Response as a String</value>
    Public ReadOnly Property Response() As String
        Get
            Return _response
        End Get
    End Property

    ''' <summary>
    ''' The time the response was made
    ''' </summary>
    ''' <value>Time Stamp as a DateTime</value>
    Public ReadOnly Property TimeStamp() As Date
        Get
            Return _time
        End Get
    End Property

    ''' <summary>
    ''' Create a new ResponseEntry
    ''' </summary>
    Friend Sub New(response As String, timeStamp As Date)
        _response = response
        _time = timeStamp
    End Sub
End Class

''' <summary>
''' Strorage of student responses
''' </summary>
''' <remarks>
''' This class provides the back end data storage for the most recent responses sent
''' from the Student device.
''' </remarks>
Public Class ResponseHistory
    Friend _deviceID As String = String.Empty
    Friend _responseHistory As New List(Of ResponseEntry)

    Friend Sub AddResponseEntry(response As String, timeStamp As Date)
        ' The Friend field can be set to Nothing from inside the assembly, so the list is
        ' recreated before use.
        If _responseHistory Is Nothing Then _responseHistory = New List(Of ResponseEntry)
        'Don't add multiple responses too close together
        If _responseHistory.Count > 0 Then
            Dim lastResponse As ResponseEntry = _responseHistory.Item(_responseHistory.Count - 1)
            ' Only the latest entry is compared. Example: if the last entry was "A" at t,
            ' another "A" at t+5ms is dropped, "A" at t+10ms is kept, and "B" at t+1ms is
            ' kept. A timestamp earlier than the last one gives a negative gap, so a matching
            ' response is also dropped.
            If lastResponse._response = response AndAlso (timeStamp - lastResponse._time).TotalMilliseconds < 10 Then
                'Don't add the same response again less than 10ms after the last one.
                Exit Sub
            End If
        End If
        _responseHistory.Add(New ResponseEntry(response, timeStamp))

        ' Keeps at most the ten newest responses and drops the oldest first.
        Do While _responseHistory.Count > 10
            _responseHistory.RemoveAt(0)
        Loop
    End Sub

    ''' <summary>
    ''' Gets the latest response entry object
    ''' </summary>
    Public ReadOnly Property Last() As ResponseEntry
        Get
            ' This throws ArgumentOutOfRangeException when no response has been added yet.
            Return _responseHistory(_responseHistory.Count - 1)
        End Get
    End Property

    ''' <summary>
    ''' Exposes an iterator to iterate through the responses stored in this object
    ''' </summary>
    ''' <value>
    ''' An iterateor ster or collection of responses
    ''' </value>
    ''' <remarks>
    ''' This read only property allows you to iterate over the responses stored in
    ''' this object.
    ''' </remarks>
    Public ReadOnly Property q() As IEnumerable(Of ResponseEntry)
        Get
            ' This returns the live list, not a copy. Callers see later additions, and
            ' enumerating it while AddResponseEntry runs throws InvalidOperationException.
            Return _responseHistory
        End Get
    End Property

    ''' <summary>
    ''' Gets the student device ID of the student this response history is for
    ''' </summary>
    ''' <value>Device ID as a String</value>
    Public ReadOnly Property DeviceID As String
        Get
            Return _deviceID
        End Get
    End Property

    Public Sub New(sDeviceID As String)
        ' The ID is stored as given, with no check for Nothing or empty.
        _deviceID = sDeviceID
    End Sub
End Class
