Imports System.IO
Imports Lorvonia.TTSessionLibrary

' Example: a session with one question, three responses, its results, and the session file written
' to the path given (or session.xml).
Module Program
    ''' <summary>
    ''' Devices 101 and 102 pick Jupiter, key 2, worth 10, and device 103 picks Mars, so the summary
    ''' prints "Correct: 2 of 3". Scoring comes before the results are read.
    ''' </summary>
    Sub Main(args As String())
        Dim session As New TTSession(TTSessionType.DraleZa)
        Dim question As MultiChoiceQuestion = session.AddQuestion(TTQuestionType.SingleResponse)
        question.Text = "Which planet is largest?"
        question.ScoringInfo.Correct = 10
        question.AddAnswer("Mars", TTValueType.Incorrect)
        question.AddAnswer("Jupiter", TTValueType.Correct)
        question.AddResponse("101", "2", Now)
        question.AddResponse("102", "2", Now)
        question.AddResponse("103", "1", Now)
        question.Score()

        Console.WriteLine(question.Text)
        For Each result As TTResult In question.GetResults().Results
            Console.WriteLine("  " & result.Name & ": " & result.Count)
        Next
        Console.WriteLine("Correct: " & question.TotalCorrect() & " of " & question.ResponseCount)

        ' A path without folders is written to the current working directory.
        Dim path As String = If(args.Length > 0, args(0), "session.xml")
        ' ToArray copies the whole stream whatever its position, so no rewind is needed here.
        File.WriteAllBytes(path, session.Save().ToArray())
        Console.WriteLine("Saved " & path)
    End Sub
End Module
