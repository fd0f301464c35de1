Imports System.Data.SqlClient
Imports ScoilHelper.Common.ScoilHelper
Imports ScoilHelper.QuizHelper

' Usage: mono Example.exe "<connection string>"
Module Example
    Sub Main(ByVal args() As String)
        ' One connection is shared by Quiz, the raw insert below and Jobs.
        Dim cn As New SqlConnection(args(0))
        Dim quiz As New Quiz(cn)
        ' The returned quiz id is the key for the question and both answers below.
        Dim id As Integer = quiz.InsertQuiz("Capitals", "European capitals", 1, 1, 0)
        quiz.SaveQuestion(id, 1, "Capital of Ireland?", "Dublin since 1922")
        ' The last argument marks the correct answer with 1; Cork gets 0.
        quiz.SaveAnswer(id, 1, 1, "Dublin", 1)
        quiz.SaveAnswer(id, 1, 2, "Cork", 0)
        Console.WriteLine("Quiz " & id & ": " & quiz.GetQuestionById(id, 1).Rows(0)("Question"))
        For Each r As DataRow In quiz.GetAnswers(id, 1).Rows
            Console.WriteLine("  " & r("IdAnswer") & ". " & r("Answer") & If(r("CorrectAnswer") = 1, " (correct)", ""))
        Next

        ' Jobs are written by another tool; add one so that the search finds something.
        Dim cmd As New SqlCommand("INSERT INTO ixvadex_admin.dev_jobs (Title, Description, location) VALUES (@t, @d, @l)", cn)
        cmd.Parameters.AddWithValue("@t", "Maths teacher")
        cmd.Parameters.AddWithValue("@d", "Secondary school needs a maths teacher")
        cmd.Parameters.AddWithValue("@l", "Dublin")
        ' ExecuteNonQuery needs an open connection, so it is opened here and closed again before
        ' Jobs uses it.
        cn.Open()
        cmd.ExecuteNonQuery()
        cn.Close()

        Dim jobs As New Jobs(cn)
        ' The default property splits on spaces and requires both words in Description, in any
        ' order, so the row added above matches.
        Dim found As DataTable = jobs("teacher maths")
        ' No match gives Nothing, not an empty table.
        If found Is Nothing Then
            Console.WriteLine("No job found")
        Else
            For Each r As DataRow In found.Rows
                Console.WriteLine("Job " & r("IdJob") & ": " & r("Title") & " (" & r("location") & ")")
            Next
        End If
    End Sub
End Module
