Imports System.Data.SqlClient
Imports System.IO

' Starts the SQL Server stand-in (stubs/SqlServer) with the 003 schema; killed on Dispose.
Public Class StandIn
    Implements IDisposable
    Private ReadOnly server As Process
    Private ReadOnly connectionString As String

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c, "\"c))
        Loop
        Dim psi As New ProcessStartInfo("dotnet", String.Format("""{0}"" 0 ""{1}""",
            Path.Combine(root, "stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll"), Path.Combine(root, "003_ScoilHelper/sql/ScoilHelper.sql")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        server = Process.Start(psi)
        Dim line As String = server.StandardOutput.ReadLine()
        connectionString = "Data Source=127.0.0.1," & line.Substring(line.LastIndexOf(":"c) + 1) & ";User ID=sa;Password=x;Initial Catalog=test"
    End Sub

    Public Function Cn() As SqlConnection
        Return New SqlConnection(connectionString)
    End Function

    ' Runs SQL with the values as @p0, @p1, ... and returns the first value it selects.
    Public Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using c As SqlConnection = Cn(), cmd As New SqlCommand(sql, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class
