Imports System.Data.SqlClient
Imports System.IO

' Starts the SQL Server stand-in (stubs/SqlServer, built in Release) on a free port with a schema script
' named from the repository root; 001's and 003's tests each derive their fixture from it.
Public MustInherit Class StandIn
    Implements IDisposable
    Private ReadOnly server As Process
    Public ReadOnly Conn As String

    Protected Sub New(ByVal schema As String)
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c, "\"c))
        Loop
        Dim info As New ProcessStartInfo("dotnet", """" & Path.Combine(root, "stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll") & """ 0 """ & Path.Combine(root, schema) & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        server = Process.Start(info)
        Dim line As String = server.StandardOutput.ReadLine()
        Conn = "Data Source=127.0.0.1," & line.Substring(line.LastIndexOf(":") + 1) & ";User ID=sa;Password=x;Initial Catalog=test"
    End Sub

    Function Cn() As SqlConnection
        Return New SqlConnection(Conn)
    End Function

    ' Runs one command with values @p0, @p1, ... and returns the first value.
    Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using c As SqlConnection = Cn(), cmd As New SqlCommand(text, c)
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
