Imports System.Data.SqlClient
Imports System.IO

' Starts the SQL Server stand-in (stubs/SqlServer, built in Release) with sql/Workflow.sql on a free port.
Public Class StandIn
    Implements IDisposable
    Private ReadOnly server As Process
    Public ReadOnly Conn As String

    Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root)
        Loop
        Dim info As New ProcessStartInfo("dotnet", """" & Path.Combine(root, "stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll") & """ 0 """ & Path.Combine(root, "001_Workflow/sql/Workflow.sql") & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        server = Process.Start(info)
        Dim line As String = server.StandardOutput.ReadLine()
        Conn = "Data Source=127.0.0.1," & line.Substring(line.LastIndexOf(":") + 1) & ";User ID=sa;Password=x;Initial Catalog=test"
    End Sub

    ' Runs one command with values @p0, @p1, ... and returns the first value.
    Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using c As New SqlConnection(Conn), cmd As New SqlCommand(text, c)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class
