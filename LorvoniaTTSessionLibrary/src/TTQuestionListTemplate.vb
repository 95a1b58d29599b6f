' Holds the default settings for a generated list of questions (scoring values, question type,
' choice count, fonts, results and timer options, response grid) and moves them to and from a
' "questionlisttemplate" XML element. Save writes one child element per setting through the
' XMLMethods helpers, and Load reads children back in any order, so each setting saved by Save
' returns to the same property. Name and NumberOfQuestions are written only for a template save;
' when an element is absent, Load leaves the property's current value, which is its default on a
' new instance. CreateCopy and GetDisplayName are standalone helpers for callers that edit or list
' templates.
Imports System.Xml

Public Class TTQuestionListTemplate

    ''' <summary>
    ''' Defaults below are what a fresh instance carries and what Load leaves in place for any
    ''' element missing from the XML.
    ''' </summary>
    Public Property Name As String = String.Empty
    Public Property CorrectValue As Double = 1.0
    Public Property IncorrectValue As Double = 0.0
    Public Property NumberOfQuestions As Integer = 1
    Public Property QuestionType As TTExternalQuestionType = TTExternalQuestionType.MultipleChoice
    Public Property NumberOfChoices As Integer = 4
    Public Property BulletStyle As TTBulletStyle = TTBulletStyle.ALPHA_UPPER
    Public Property QuestionFont As String = "Verdana"
    Public Property QuestionFontSize As Integer = 12
    Public Property AnswerFont As String = "Verdana"
    Public Property AnswerFontSize As Integer = 12
    Public Property ShowResults As Boolean = True
    Public Property CorrectAnswerIndicator As Boolean = False
    Public Property CountdownTimer As Boolean = False
    Public Property CountdownTime As Integer = 30
    Public Property ResponseGrid As TTQuestion.TTResponseGrid = TTQuestion.TTResponseGrid.NONE

    'Question types adjusted to reflect the shapes sent back from the returns tables.
    Public Enum TTExternalQuestionType
        ''' <summary>
        ''' Load reads the question type back as an integer, so these explicit numbers are what
        ''' saved files hold; renumbering a member changes how existing files are read.
        ''' </summary>
        MultipleChoice = 1
        ShortAnswer = 2
        NumericResponse = 3
        TrueFalse = 4
        Matching = 5
        GroupAssignment = 6
        PriorityRanking = 7
        Essay = 8
        Moment2Moment = 9
        HotSpot = 10
    End Enum

    ''' <summary>
    ''' With bIsTemplateSave left False, the output has no name or numberofquestions element, so a
    ''' later Load keeps whatever Name and NumberOfQuestions the target instance already had.
    ''' </summary>
    Public Sub Save(ByRef xWriter As XmlWriter, Optional bIsTemplateSave As Boolean = False)
        xWriter.WriteStartElement("questionlisttemplate")
        If bIsTemplateSave Then
            XMLMethods.SimpleNode(xWriter, "name", Name)
        End If
        XMLMethods.SimpleNode(xWriter, "correctvalue", CorrectValue)
        XMLMethods.SimpleNode(xWriter, "incorrectvalue", IncorrectValue)
        If bIsTemplateSave Then
            XMLMethods.SimpleNode(xWriter, "numberofquestions", NumberOfQuestions)
        End If
        XMLMethods.SimpleNode(xWriter, "questiontype", QuestionType)
        XMLMethods.SimpleNode(xWriter, "numberofchoices", NumberOfChoices)
        XMLMethods.SimpleNode(xWriter, "bulletstyle", BulletStyle)
        XMLMethods.SimpleNode(xWriter, "questionfont", QuestionFont)
        XMLMethods.SimpleNode(xWriter, "questionfontsize", QuestionFontSize)
        XMLMethods.SimpleNode(xWriter, "answerfont", AnswerFont)
        XMLMethods.SimpleNode(xWriter, "answerfontsize", AnswerFontSize)
        XMLMethods.SimpleNode(xWriter, "showresults", ShowResults)
        ' These two booleans go through ConditionalNode while ShowResults uses SimpleNode; Load
        ' reads all three the same way and keeps the current value when an element is absent.
        XMLMethods.ConditionalNode(xWriter, "correctanswerindicator", CorrectAnswerIndicator)
        XMLMethods.ConditionalNode(xWriter, "countdowntimer", CountdownTimer)
        XMLMethods.SimpleNode(xWriter, "countdowntime", CountdownTime)
        XMLMethods.SimpleNode(xWriter, "responsegrid", ResponseGrid)
        xWriter.WriteEndElement()
    End Sub

    Public Sub Load(srData As XmlReader)
        ' The reader must be on the questionlisttemplate start tag; this Read steps past it to the
        ' first child.
        srData.Read()
        ' The loop ends at the first end element, or at any node named questionlisttemplate, so
        ' each branch must leave the reader past the child it handled or the loop would stop early
        ' or repeat.
        While srData.NodeType <> XmlNodeType.EndElement AndAlso srData.Name <> "questionlisttemplate"
            Select Case srData.Name
                Case "name"
                    Name = XMLMethods.ReadXMLString(srData)
                Case "correctvalue"
                    CorrectValue = XMLMethods.ReadXMLDouble(srData)
                Case "incorrectvalue"
                    IncorrectValue = XMLMethods.ReadXMLDouble(srData)
                Case "numberofquestions"
                    NumberOfQuestions = XMLMethods.ReadXMLInteger(srData)
                Case "questiontype"
                    ' The integer is assigned straight to the enum with no range check, so a value
                    ' outside 1 to 10 is kept as-is and later shows as unknown in GetDisplayName.
                    QuestionType = XMLMethods.ReadXMLInteger(srData)
                Case "numberofchoices"
                    NumberOfChoices = XMLMethods.ReadXMLInteger(srData)
                Case "bulletstyle"
                    BulletStyle = XMLMethods.ReadXMLInteger(srData)
                Case "questionfont"
                    QuestionFont = XMLMethods.ReadXMLString(srData)
                Case "questionfontsize"
                    QuestionFontSize = XMLMethods.ReadXMLInteger(srData)
                Case "answerfont"
                    AnswerFont = XMLMethods.ReadXMLString(srData)
                Case "answerfontsize"
                    AnswerFontSize = XMLMethods.ReadXMLInteger(srData)
                Case "showresults"
                    ShowResults = XMLMethods.ReadXMLBoolean(srData)
                Case "correctanswerindicator"
                    CorrectAnswerIndicator = XMLMethods.ReadXMLBoolean(srData)
                Case "countdowntimer"
                    CountdownTimer = XMLMethods.ReadXMLBoolean(srData)
                Case "countdowntime"
                    CountdownTime = XMLMethods.ReadXMLInteger(srData)
                Case "responsegrid"
                    ResponseGrid = XMLMethods.ReadXMLInteger(srData)
                ' Elements from other versions of the format are skipped instead of failing the
                ' load, so extra data in a file is tolerated.
                Case Else
                    'Unknown node, eat it.
                    XMLMethods.DestroyUnknownNode(srData)
            End Select
            XMLMethods.EatWhiteSpace(srData)
        End While

        'On the "end" of the node, read again to fully consume the end tag.
        srData.Read()
    End Sub

    ''' <summary>
    ''' For an instance loaded from a non-template save, Name is still empty, so this returns an
    ''' empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Every property is a string, number, enum or boolean, so this field-by-field copy shares no
    ''' mutable state with the original; a new property must be added here as well as in Save and
    ''' Load.
    ''' </summary>
    Public Function CreateCopy() As TTQuestionListTemplate
        Dim NewCopy As New TTQuestionListTemplate

        NewCopy.Name = Name
        NewCopy.CorrectValue = CorrectValue
        NewCopy.IncorrectValue = IncorrectValue
        NewCopy.NumberOfQuestions = NumberOfQuestions
        NewCopy.QuestionType = QuestionType
        NewCopy.NumberOfChoices = NumberOfChoices
        NewCopy.BulletStyle = BulletStyle
        NewCopy.QuestionFont = QuestionFont
        NewCopy.QuestionFontSize = QuestionFontSize
        NewCopy.AnswerFont = AnswerFont
        NewCopy.AnswerFontSize = AnswerFontSize
        NewCopy.ShowResults = ShowResults
        NewCopy.CorrectAnswerIndicator = CorrectAnswerIndicator
        NewCopy.CountdownTimer = CountdownTimer
        NewCopy.CountdownTime = CountdownTime
        NewCopy.ResponseGrid = ResponseGrid

        Return NewCopy
    End Function

    ''' <summary>
    ''' HotSpot has no case of its own, so it returns the same text as any undefined value;
    ''' GroupAssignment returns the QuestionTypeDemo resource.
    ''' </summary>
    Public Shared Function GetDisplayName(value As TTExternalQuestionType) As String
        Select Case value
            Case TTExternalQuestionType.Essay
                Return My.Resources.Localization.QuestionTypeEssay
            Case TTExternalQuestionType.GroupAssignment
                Return My.Resources.Localization.QuestionTypeDemo
            Case TTExternalQuestionType.Matching
                Return My.Resources.Localization.QuestionTypeMatching
            Case TTExternalQuestionType.Moment2Moment
                Return My.Resources.Localization.QuestionTypeM2M
            Case TTExternalQuestionType.MultipleChoice
                Return My.Resources.Localization.QuestionTypeChoice
            Case TTExternalQuestionType.NumericResponse
                Return My.Resources.Localization.QuestionTypeNumeric
            Case TTExternalQuestionType.PriorityRanking
                Return My.Resources.Localization.QuestionTypePriority
            Case TTExternalQuestionType.ShortAnswer
                Return My.Resources.Localization.QuestionTypeShort
            Case TTExternalQuestionType.TrueFalse
                Return My.Resources.Localization.QuestionTypeTrue
            Case Else
                Return My.Resources.Localization.QuestionTypeUnknown
        End Select
    End Function

End Class
