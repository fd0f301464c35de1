Imports System.Data.SqlClient

''' <summary>
''' Runs commands over the connection the caller hands in. It opens that connection when it is
''' not open and never closes it: the callers close it, and a returned reader keeps it open.
''' </summary>
Public NotInheritable Class SqlHelper

    Private Sub New()
    End Sub

    ' Slots that are Nothing are left out of the command.
    Private Shared Function PrepareCommand(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters() As SqlParameter) As SqlCommand
        Dim command As New SqlCommand(commandText, connection)
        command.CommandType = commandType
        If Not commandParameters Is Nothing Then
            For Each parameter As SqlParameter In commandParameters
                If Not parameter Is Nothing Then command.Parameters.Add(parameter)
            Next
        End If
        If connection.State <> ConnectionState.Open Then connection.Open()
        Return command
    End Function

    Public Shared Function ExecuteNonQuery(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
        Return PrepareCommand(connection, commandType, commandText, commandParameters).ExecuteNonQuery()
    End Function

    Public Shared Function ExecuteDataset(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
        Dim ds As New DataSet()
        Dim adapter As New SqlDataAdapter(PrepareCommand(connection, commandType, commandText, commandParameters))
        adapter.Fill(ds)
        Return ds
    End Function

    Public Shared Function ExecuteReader(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
        Return PrepareCommand(connection, commandType, commandText, commandParameters).ExecuteReader()
    End Function

End Class
