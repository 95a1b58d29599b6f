''' <summary>
''' Declares ITTSessionWatcher, which is told of new questions and participants and of TTSessionCode
''' errors, warnings and progress, and ITTEvent, a timestamped event that saves itself to an
''' XmlWriter.
''' </summary>
Public Interface ITTSessionWatcher
    Sub NewQuestion(ByVal question As TTQuestion)
    Sub NewParticipant(ByVal participant As TTParticipant)
    Sub ErrorMessage(ByVal message As TTSessionCode, ByVal data As String)
    Sub WarningMessage(ByVal message As TTSessionCode, ByVal data As String)
    Sub ProgressMessage(ByVal message As TTSessionCode, ByVal data As String)
End Interface

Namespace TTEvents
Public Interface ITTEvent
    Property TimeStamp As Date
    Function GetDescription() As String
    Sub Save(ByRef xWriter As Xml.XmlWriter)
    Function CreateEventMessage() As TTMessage
End Interface
End Namespace
