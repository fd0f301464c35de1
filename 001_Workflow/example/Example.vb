Imports System.Data.SqlClient
Imports Workflow.Account
Imports Workflow.Roles

' Creates an account, logs it on, sets and reads a property. Argument: the connection string.
Module Example
    Sub Main(ByVal args() As String)
        ' Each helper object gets its own connection, built from the first argument.
        Dim user As New User(New SqlConnection(args(0)))
        user.Insert("alice", "secret", "alice@example.com")
        ' The account id is read back by name after the insert.
        Dim id As Integer = user.GetUserId("alice")
        Console.WriteLine("Created account " & id)
        Console.WriteLine("Right password: " & user.Authenticated("alice", "secret"))
        ' A failed check returns False and leaves the reason in Message.
        Console.WriteLine("Wrong password: " & user.Authenticated("alice", "guess") & " (" & user.Message & ")")

        Dim props As New Userproperty(New SqlConnection(args(0)))
        props.Insert(id, "Theme", "Blue")
        ' GetValue gives a table, so Rows(0) needs the property to exist.
        Console.WriteLine("Theme: " & props.GetValue(id, "Theme").Rows(0)("Value"))
    End Sub
End Module
