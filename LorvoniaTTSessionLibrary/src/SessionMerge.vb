' Holds what every session-merge strategy shares: a subclass implements
' MergeSessions(workingPath), which builds _merged from _sourceSessions and may set _courseId, and
' callers then read MergedSession and CourseId. Each instance creates its own temporary directory
' when constructed. The helpers hand out suffixed device IDs on collisions, build a default list
' name from the current time, and copy attendance polls and each responder's attendance marks by
' position.
Imports System.IO

Public MustInherit Class SessionMerge
    Protected _sourceSessions As List(Of TTSession)
    Protected _merged As TTSession
    Protected _tempPath As String
    Protected _courseId As Guid = Guid.Empty
    ''' <summary>
    ''' Last suffix handed out for each base device ID, kept for the life of the instance and shared
    ''' by every FindFreeDeviceID call in one merge.
    ''' </summary>
    Dim takenDeviceIds As New SortedList(Of String, Integer)

    MustOverride Function MergeSessions(ByVal workingPath As String) As Boolean

    Sub New(ByVal sessions As List(Of TTSession))
        _sourceSessions = sessions
        _tempPath = Path.GetTempPath & ShowGUID(Guid.NewGuid)
        Directory.CreateDirectory(_tempPath)
        _tempPath &= "\"
    End Sub

    Public ReadOnly Property MergedSession() As TTSession
        Get
            Return _merged
        End Get
    End Property

    Public ReadOnly Property CourseId() As Guid
        Get
            Return _courseId
        End Get
    End Property

    Protected Function FindFreeDeviceID(ByVal session As TTSession, ByVal deviceId As String) As String
        Dim counter As Integer = 2
        Dim newDeviceId As String = deviceId

        ' Suffixes start at 2 and rise per base ID, with the number coming from this counter
        ' alone: the first call for "A" returns "A_2" and the next returns "A_3".
        If takenDeviceIds.ContainsKey(deviceId) Then
            Dim i As Integer = takenDeviceIds(deviceId) + 1
            newDeviceId = deviceId & "_" & i
            takenDeviceIds(deviceId) = i
        Else
            newDeviceId = deviceId & "_2"
            takenDeviceIds.Add(deviceId, 2)
        End If

        Return newDeviceId
    End Function


    Protected Function DefaultFileName()
        ' Slashes and colons in the short date and time are replaced with hyphens, so the name
        ' holds no path separators.
        Return DisplayString(My.Resources.Localization.MergedSessionFileName, Replace(Now.ToShortDateString, "/", "-") & " " & Replace(Now.ToShortTimeString, ":", "-"))
    End Function

    Protected Function CreateMergedAttendancePolls(ByVal originalSession As TTSession, ByVal newSession As TTSession) As List(Of TTAttendance)
        Dim mergedAttendancePollList As New List(Of TTAttendance)
        ' The returned list keeps the order of originalSession.AttendanceList, so its entry i
        ' stands for originalSession.Attendance(i).
        For Each attendance In originalSession.AttendanceList
            Dim newAttendancePoll As TTAttendance = newSession.AddAttendance()
            newAttendancePoll.Name = attendance.Name
            newAttendancePoll.StartTime = attendance.StartTime
            newAttendancePoll.EndTime = attendance.EndTime

            mergedAttendancePollList.Add(newAttendancePoll)
        Next

        Return mergedAttendancePollList
    End Function

    Protected Sub MergeResponderAttendancePolls(ByVal oldResponder As TTResponder, ByVal newResponder As TTResponder, ByVal originalSession As TTSession, ByVal newAttendanceList As List(Of TTAttendance))
        If newResponder Is Nothing Then Exit Sub
        If oldResponder Is Nothing Then Exit Sub
        ' Values are copied by index, so newAttendanceList must come from
        ' CreateMergedAttendancePolls for the same originalSession.
        For i = 0 To originalSession.AttendanceCount - 1
            newResponder(newAttendanceList(i)) = oldResponder(originalSession.Attendance(i))
        Next
    End Sub
End Class
