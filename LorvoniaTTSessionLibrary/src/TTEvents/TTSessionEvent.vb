' Defines the abstract base for session events, and a factory that builds a concrete event from a
' stored type code, a list of string parameters and a timestamp. Create picks the subclass from
' the code and passes it the first parameter, or the first two for some types. When the list is
' null or too short it supplies defaults ("", -1, 0 or Nothing), and it sends unrecognised codes
' to UnknownSessionEvent. Subclasses supply the description and XML output. The nested comparer
' orders events by timestamp, then by type code, then by description.
Option Explicit On
Option Strict On
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace TTEvents
Public MustInherit Class TTSessionEvent
	Implements ITTEvent

	''' <summary>
	''' Create switches on these codes, and any value without its own Case becomes an
	''' UnknownSessionEvent. A new value therefore needs a matching Case there to get a dedicated
	''' class.
	''' </summary>
	Public Enum SessionEventType
		LEGACY = 0
		SLIDESHOW_STARTED = 1
		SLIDESHOW_ENDED = 2

		' Slide events
		' NOTE: these values are sequential and must remain sequential because 
		' they are checked against in sequence all over the place.
		SLIDE_POLLING_OPENED = 100
		SLIDE_REPOLLING_OPENED = 101
		SLIDE_POLLING_CLOSED = 102
		SLIDE_VIEWED = 103

		' Question events
		' NOTE: these values are sequential and must remain sequential because
		' they are checked against in sequence all over the place.
		QUESTION_POLLING_OPENED = 200
		QUESTION_REPOLLING_OPENED = 201
		QUESTION_POLLING_CLOSED = 202
		QUESTION_REMOVED = 203

		' Test events
		' NOTE: these values are sequential and must remain sequential because
		' they are checked against in sequence all over the place.
		ACCEPTING_TEST_LOGINS = 300
		TEST_STARTED = 301
		TEST_ENDED = 302

		' Attendance events
		' NOTE: these values are sequential and must remain sequential because
		' they are checked against in sequence all over the place.
		ATTENDANCE_OPEN = 400
		ATTENDANCE_CLOSED = 401

		''' <summary>
		''' In Create each of these codes takes one or two string parameters, and a missing second
		''' parameter becomes "".
		''' </summary>
		BAD_DEVICEID = 10001
		BAD_FEEDBACK = 10002
		BAD_RESPONSE = 10003
		BAD_USER_INFO = 10004
	End Enum

#Region "Properties"
	Public Property TimeStamp As DateTime Implements ITTEvent.TimeStamp
	''' <summary>
	''' Create never assigns this property. The comparer uses it as the tie-breaker after the
	''' timestamp.
	''' </summary>
	Public Property EventType As SessionEventType
#End Region

	''' <summary>
	''' Every Case assigns sessionEvent, so the timestamp assignment at the end never meets Nothing.
	''' Numeric types go through CInt, so text that cannot be converted throws instead of falling
	''' back to the default. For example, SLIDE_VIEWED with ["7"] gives SlideViewedEvent(7), while a
	''' null or empty list gives SlideViewedEvent(-1).
	''' </summary>
	Public Shared Function Create(eventType As SessionEventType, parametersList As List(Of String), timeStamp As DateTime) As ITTEvent
		Dim sessionEvent As ITTEvent = Nothing
		Select Case eventType
			Case SessionEventType.LEGACY
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New LegacySessionEvent(parametersList(0))
				Else
					sessionEvent = New LegacySessionEvent("")
				End If
			Case SessionEventType.SLIDESHOW_STARTED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New SlideShowStartedEvent(parametersList(0))
				Else
					sessionEvent = New SlideShowStartedEvent("")
				End If
			Case SessionEventType.SLIDESHOW_ENDED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New SlideShowEndedEvent(parametersList(0))
				Else
					sessionEvent = New SlideShowEndedEvent("")
				End If
			Case SessionEventType.SLIDE_POLLING_OPENED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					' -1 is the default used by the slide and question events when no number was
					' stored, as opposed to 0 for attendance.
					sessionEvent = New SlidePollingOpenedEvent(CInt(parametersList(0)))
				Else
					sessionEvent = New SlidePollingOpenedEvent(-1)
				End If
			Case SessionEventType.SLIDE_REPOLLING_OPENED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New SlideRepollingOpenedEvent(CInt(parametersList(0)))
				Else
					sessionEvent = New SlideRepollingOpenedEvent(-1)
				End If
			Case SessionEventType.SLIDE_POLLING_CLOSED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New SlidePollingClosedEvent(CInt(parametersList(0)))
				Else
					sessionEvent = New SlidePollingClosedEvent(-1)
				End If
			Case SessionEventType.SLIDE_VIEWED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New SlideViewedEvent(CInt(parametersList(0)))
				Else
					sessionEvent = New SlideViewedEvent(-1)
				End If
			Case SessionEventType.QUESTION_POLLING_OPENED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New QuestionPollingOpenedEvent(CInt(parametersList(0)))
				Else
					sessionEvent = New QuestionPollingOpenedEvent(-1)
				End If
			Case SessionEventType.QUESTION_REPOLLING_OPENED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New QuestionRepollingOpenedEvent(CInt(parametersList(0)))
				Else
					sessionEvent = New QuestionRepollingOpenedEvent(-1)
				End If
			Case SessionEventType.QUESTION_REMOVED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New QuestionRemovedEvent(CInt(parametersList(0)))
				Else
					sessionEvent = New QuestionRemovedEvent(-1)
				End If
			Case SessionEventType.QUESTION_POLLING_CLOSED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New QuestionPollingClosedEvent(CInt(parametersList(0)))
				Else
					sessionEvent = New QuestionPollingClosedEvent(-1)
				End If
			Case SessionEventType.ACCEPTING_TEST_LOGINS
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New AcceptingTestLoginsEvent(parametersList(0))
				Else
					sessionEvent = New AcceptingTestLoginsEvent("")
				End If
			Case SessionEventType.TEST_STARTED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New TestStartedEvent(parametersList(0))
				Else
					sessionEvent = New TestStartedEvent("")
				End If
			Case SessionEventType.TEST_ENDED
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New TestEndedEvent(parametersList(0))
				Else
					sessionEvent = New TestEndedEvent("")
				End If
			Case SessionEventType.ATTENDANCE_OPEN
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New AttendanceOpenEvent(CInt(parametersList(0)))
				Else
					' Attendance falls back to 0 rather than the -1 that the slide and question
					' events use.
					sessionEvent = New AttendanceOpenEvent(0)
				End If
			Case SessionEventType.ATTENDANCE_CLOSED
				' The two-parameter test comes first so that it takes priority. For example, ["5",
				' "x"] gives (5, "x"), ["5"] gives (5, Nothing) and an empty list gives (0,
				' Nothing).
				If parametersList IsNot Nothing AndAlso parametersList.Count > 1 Then
					sessionEvent = New AttendanceCloseEvent(CInt(parametersList(0)), parametersList(1))
				ElseIf parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New AttendanceCloseEvent(CInt(parametersList(0)), Nothing)
				Else
					sessionEvent = New AttendanceCloseEvent(0, Nothing)
				End If
			Case SessionEventType.BAD_DEVICEID
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					sessionEvent = New BadDeviceIdEvent(parametersList(0))
				Else
					sessionEvent = New BadDeviceIdEvent("")
				End If
			Case SessionEventType.BAD_FEEDBACK
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					' The outer check already guarantees Count >= 1, so Case Else means two or
					' more parameters. Any parameters beyond the second are ignored.
					Select Case parametersList.Count
						Case 1
							sessionEvent = New BadFeedbackEvent(parametersList(0), "")
						Case Else
							sessionEvent = New BadFeedbackEvent(parametersList(0), parametersList(1))
					End Select
				Else
					sessionEvent = New BadFeedbackEvent("", "")
				End If
			Case SessionEventType.BAD_RESPONSE
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					Select Case parametersList.Count
						Case 1
							sessionEvent = New BadResponseEvent(parametersList(0), "")
						Case Else
							sessionEvent = New BadResponseEvent(parametersList(0), parametersList(1))
					End Select
				Else
					sessionEvent = New BadResponseEvent("", "")
				End If
			Case SessionEventType.BAD_USER_INFO
				If parametersList IsNot Nothing AndAlso parametersList.Count > 0 Then
					Select Case parametersList.Count
						Case 1
							sessionEvent = New BadUserInfoEvent(parametersList(0), "")
						Case Else
							sessionEvent = New BadUserInfoEvent(parametersList(0), parametersList(1))
					End Select
				Else
					sessionEvent = New BadUserInfoEvent("", "")
				End If
			Case Else
				' The raw type code and the whole parameter list are passed on, so nothing stored
				' for an unrecognised code is dropped here.
				sessionEvent = New UnknownSessionEvent(eventType, parametersList, timeStamp)
		End Select
		' This runs after construction for every branch, so the caller's timestamp replaces
		' whatever value the constructor may have set.
		sessionEvent.TimeStamp = timeStamp
		Return sessionEvent
	End Function

	''' <summary>
	''' The base class returns Nothing, so callers that use the ITTEvent interface must allow for a
	''' null message.
	''' </summary>
	Public Function CreateEventMessage() As TTMessage Implements ITTEvent.CreateEventMessage
		Return Nothing
	End Function

	Public MustOverride Function GetDescription() As String Implements ITTEvent.GetDescription
	Public MustOverride Sub Save(ByRef xWriter As XmlWriter) Implements ITTEvent.Save

	Public Class TTSessionEventComparer
		Implements IComparer(Of TTSessionEvent)

		''' <summary>
		''' The order is by timestamp, then by numeric type code, then by culture-sensitive
		''' comparison of the descriptions. For example, two events with the same timestamp put
		''' SLIDE_VIEWED (103) before QUESTION_POLLING_OPENED (200). Null arguments are not handled.
		''' </summary>
		Function Compare(x As TTSessionEvent, y As TTSessionEvent) As Integer Implements IComparer(Of TTSessionEvent).Compare
			Dim returnValue As Integer

			returnValue = Date.Compare(x.TimeStamp, y.TimeStamp)


			If returnValue <> 0 Then
				Return returnValue
			End If

			' Explicit comparisons return exactly -1 or 1 and avoid relying on subtraction of the
			' enum values.
			If x.EventType > y.EventType Then
				Return 1
			ElseIf x.EventType < y.EventType Then
				Return -1
			End If

			Return String.Compare(x.GetDescription, y.GetDescription)

		End Function
	End Class

	''' <summary>
	''' Because this constructor is protected, only subclasses can be instantiated, and Create is
	''' the shared way to build one from stored data.
	''' </summary>
	Protected Sub New()
	End Sub
End Class
End Namespace
