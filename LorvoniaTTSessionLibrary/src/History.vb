Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Change history of a file. Add appends, so events stay in the order they were recorded.
''' </summary>
Public Class History
	Public Enum EventType
		Unknown = 0
		CREATED = 1
		CONTINUED = 2
		ROSTER_CHANGED = 101
		OWNER_CHANGED = 102
	End Enum

	Public Class HistoryEvent
		Public eventType As EventType
		Public timeStamp As DateTime
		Public version As String
		Public parameters As List(Of EventParameter)

		''' <summary>
		''' An extension for future versions of the file. If parameters are added in
		''' a future version, they will be detected in older versions and loaded into
		''' a schemaless data object.
		''' </summary>
		''' <remarks></remarks>
		<JsonExtensionData>
		Public schemalessData As Dictionary(Of String, JToken)

		''' <summary>
		''' parameters starts empty so Add can append without a null check.
		''' </summary>
		Friend Sub New()
			parameters = New List(Of EventParameter)
		End Sub

		Public Sub Add(name As String, value As String, Optional internalValue As String = Nothing)
			parameters.Add(New EventParameter(name, value, internalValue))
		End Sub
	End Class

	Public Class EventParameter
		Public Const NEW_VALUE As String = "newValue"
		Public name As String
		Public internalValue As String
		Public value As String

		''' <summary>
		''' An extension for future versions of the file. If parameters are added in
		''' a future version, they will be detected in older versions and loaded into
		''' a schemaless data object.
		''' </summary>
		''' <remarks></remarks>
		<JsonExtensionData>
		Public schemalessData As Dictionary(Of String, JToken)

		''' <summary>
		''' The parameterless constructor lets Json.NET create the object when reading a file back.
		''' </summary>
		Public Sub New()
		End Sub

		Public Sub New(eventName As String, eventValue As String, Optional eventInternal As String = Nothing)
			name = eventName
			value = eventValue
			internalValue = eventInternal
		End Sub
	End Class

	Public events As List(Of HistoryEvent)

	Public Sub New()
		events = New List(Of HistoryEvent)()
	End Sub

    ''' <summary>
    ''' Adds a history event of the specified type
    ''' </summary>
    ''' <param name="eventType">Type of event to add</param>
    ''' <returns>History event added, so accept changes should know whether to notify change on cloud</returns>
    Public Function Add(eventType As EventType) As HistoryEvent
        Dim historyEvent As New HistoryEvent()
        historyEvent.eventType = eventType
        ' Now() is local time, not UTC, so stamps depend on the machine's time zone.
        historyEvent.timeStamp = Now()
        ' Records the running application's version with each event.
        historyEvent.version = My.Application.Info.Version.ToString()
        events.Add(historyEvent)
        Debug.Print("******************** HISTORY EVENT ADDED - " + eventType.ToString())
        Return historyEvent
    End Function
End Class
