' Holds the shared data and behaviour for events tied to one participant device: a time stamp, an
' event kind, a device id and optional first and last names. The shared Create factory turns a
' numeric event kind and a positional list of string parameters into a concrete subclass. Where
' parameters are missing it fills them with empty strings, and it stamps every result with the
' given time. Subclasses supply the description text and the XML output, while CreateEventMessage
' returns Nothing unless a subclass overrides it. The nested comparer sorts events by time, then
' by kind, then by device id, then by description.
Imports Lorvonia.LorvoniaMessages
Imports System.Xml

Namespace TTEvents
    Public MustInherit Class TTParticipantEvent
        Implements ITTEvent

        Public Property TimeStamp As Date Implements ITTEvent.TimeStamp

        Public Property EventType As ParticipantEventType

        Public Property DeviceID As String
        Public Property FirstName As String
        Public Property LastName As String
        ''' <summary>
        ''' Builds "Last, First" only when both parts are non-empty, so LastName "B" and FirstName
        ''' "A" give "B, A". When only one part is set, that part is returned alone, and when
        ''' neither is set the result is an empty string rather than Nothing.
        ''' </summary>
        Public ReadOnly Property ParticipantName As String
            Get
                If Not String.IsNullOrEmpty(LastName) AndAlso Not String.IsNullOrEmpty(FirstName) Then
                    Return LastName & ", " & FirstName
                ElseIf Not String.IsNullOrEmpty(Me.LastName) Then
                    Return LastName
                ElseIf Not String.IsNullOrEmpty(FirstName) Then
                    Return FirstName
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Uses the device-only resource format when ParticipantName is empty and the name-plus-id
        ''' format otherwise. GetDisplayName therefore never shows a stray ", " or an empty name.
        ''' </summary>
        Protected Function GetDisplayName() As String
            If String.IsNullOrEmpty(Me.ParticipantName) Then
                Return DisplayString(My.Resources.Localization.ParticipantDeviceID, DeviceID)
            Else
                Return DisplayString(My.Resources.Localization.ParticipantNameAndID, ParticipantName, DeviceID)
            End If
        End Function

        ''' <summary>
        ''' Session-level kinds use 0 to 5 and test-level kinds start at 100. The comparer breaks
        ''' time ties on these numbers, so at equal times JOINED_SESSION (1) sorts before
        ''' JOINED_TEST (100).
        ''' </summary>
        Public Enum ParticipantEventType
            LEGACY = 0
            JOINED_SESSION = 1
            REJOINED_SESSION = 2
            REENTERED_APPLICATION = 3
            EXITED_SESSION = 4
            EXITED_APPLICATION = 5

            JOINED_TEST = 100
            ENTERED_TEST = 101
            SUBMITTED_TEST = 102
            CLEARED_TEST = 103
            RECOVERED_TEST = 104

        End Enum

        ''' <summary>
        ''' parametersList may be Nothing or shorter than a kind expects, and each missing position
        ''' becomes "". A value that matches no case, for example 7 converted to this enum, falls to
        ''' UnknownParticipantEvent, which keeps the raw list and time.
        ''' </summary>
        Public Shared Function Create(eventType As ParticipantEventType, deviceID As String, parametersList As List(Of String), timeStamp As Date) As ITTEvent
            Dim pEvent As ITTEvent
            Select Case eventType
                Case ParticipantEventType.LEGACY
                    If parametersList IsNot Nothing AndAlso parametersList.Count >= 1 Then
                        pEvent = New LegacyParticipantEvent(deviceID, parametersList(0))
                    Else
                        pEvent = New LegacyParticipantEvent(deviceID, "")
                    End If
                Case ParticipantEventType.JOINED_SESSION
                    If parametersList IsNot Nothing AndAlso parametersList.Count >= 1 Then
                        ' A list of 2 items gives ("p0", "p1", "") as the parameters, and any
                        ' items past the third are ignored.
                        Select Case parametersList.Count
                            Case 1
                                pEvent = New JoinedSessionEvent(deviceID, parametersList(0), "", "")
                            Case 2
                                pEvent = New JoinedSessionEvent(deviceID, parametersList(0), parametersList(1), "")
                            Case Else
                                pEvent = New JoinedSessionEvent(deviceID, parametersList(0), parametersList(1), parametersList(2))
                        End Select
                    Else
                        pEvent = New JoinedSessionEvent(deviceID, "", "", "")
                    End If
                Case ParticipantEventType.REJOINED_SESSION
                    If parametersList IsNot Nothing AndAlso parametersList.Count >= 1 Then
                        Select Case parametersList.Count
                            Case 1
                                pEvent = New RejoinedSessionEvent(deviceID, parametersList(0), "", "")
                            Case 2
                                pEvent = New RejoinedSessionEvent(deviceID, parametersList(0), parametersList(1), "")
                            Case Else
                                pEvent = New RejoinedSessionEvent(deviceID, parametersList(0), parametersList(1), parametersList(2))
                        End Select
                    Else
                        pEvent = New RejoinedSessionEvent(deviceID, "", "", "")
                    End If
                ' These kinds take only the device id, so any parameters in the list are dropped.
                Case ParticipantEventType.REENTERED_APPLICATION
                    pEvent = New ReenteredApplicationEvent(deviceID)
                Case ParticipantEventType.EXITED_SESSION
                    pEvent = New ExitedSessionEvent(deviceID)
                Case ParticipantEventType.EXITED_APPLICATION
                    pEvent = New ExitedApplicationEvent(deviceID)
                Case ParticipantEventType.JOINED_TEST
                    If parametersList IsNot Nothing AndAlso parametersList.Count >= 1 Then
                        pEvent = New JoinedTestEvent(deviceID, parametersList(0))
                    Else
                        pEvent = New JoinedTestEvent(deviceID, "")
                    End If
                Case ParticipantEventType.ENTERED_TEST
                    If parametersList IsNot Nothing AndAlso parametersList.Count >= 1 Then
                        pEvent = New EnteredTestEvent(deviceID, parametersList(0))
                    Else
                        pEvent = New EnteredTestEvent(deviceID, "")
                    End If
                Case ParticipantEventType.SUBMITTED_TEST
                    If parametersList IsNot Nothing AndAlso parametersList.Count >= 1 Then
                        pEvent = New SubmittedTestEvent(deviceID, parametersList(0))
                    Else
                        pEvent = New SubmittedTestEvent(deviceID, "")
                    End If
                Case ParticipantEventType.CLEARED_TEST
                    pEvent = New ClearedTestEvent(deviceID)
                Case ParticipantEventType.RECOVERED_TEST
                    pEvent = New RecoveredTestEvent(deviceID)
                Case Else
                    pEvent = New UnknownParticipantEvent(eventType, deviceID, parametersList, timeStamp)
            End Select

            ' Assigned after construction, so the caller's time replaces any value a subclass
            ' constructor may have set.
            pEvent.TimeStamp = timeStamp

            Return pEvent
        End Function
        Public MustOverride Function GetDescription() As String Implements ITTEvent.GetDescription

        Public MustOverride Sub Save(ByRef XWriter As XmlWriter) Implements ITTEvent.Save
        ''' <summary>
        ''' Callers must allow for Nothing, because this default builds no message.
        ''' </summary>
        Public Overridable Function CreateEventMessage() As TTMessage Implements ITTEvent.CreateEventMessage
            Return Nothing
        End Function

        Public Class TTParticipantEventComparer
            Implements System.Collections.Generic.IComparer(Of TTParticipantEvent)

            ''' <summary>
            ''' A non-zero time difference decides the order at once, and kind, device id and
            ''' description are only consulted on an exact time tie. Two events at the same instant
            ''' with kinds 4 and 2 return 1.
            ''' </summary>
            Public Function Compare(x As TTParticipantEvent, y As TTParticipantEvent) As Integer Implements IComparer(Of TTParticipantEvent).Compare
                Dim c = DateTime.Compare(x.TimeStamp, y.TimeStamp)

                If c = 0 Then
                    If x.EventType > y.EventType Then
                        Return 1
                    ElseIf x.EventType < y.EventType Then
                        Return -1
                    Else
                        'Same event type. Compare on device id, otherwise, on description
                        Dim c2 = String.Compare(x.DeviceID, y.DeviceID)

                        If c2 <> 0 Then Return c2

                        ' The last tie-break uses each subclass's description text, so two events
                        ' of the same kind, time and device with equal descriptions compare as 0.
                        Return String.Compare(x.GetDescription(), y.GetDescription())
                    End If

                Else
                    Return c
                End If
            End Function
        End Class
    End Class
End Namespace
