Imports System.Data
Imports System.Data.SqlClient
Imports DAL
Namespace Roles
''' <summary>
''' Per-account property/value store: each method calls one AccountProperty_ stored procedure on the
''' caller's connection and then closes that connection in a Finally block, even when the call
''' throws. A row is identified by account id plus property name.
''' </summary>
Public Class Userproperty
    ''' <summary>
    ''' Supplied by the caller and shared by every method; this class closes it but never opens or
    ''' disposes of it.
    ''' </summary>
    Private m_Connection As SqlConnection
    Private m_ErrorMsg As String
    Sub New(ByVal Connection As SqlConnection)
        m_Connection = Connection
    End Sub

    ''' <summary>
    ''' Both dates are set to the current local time, from two separate Date.Now reads.
    ''' </summary>
    Sub Insert(ByVal UserID As Integer, ByVal UserProperty As String, ByVal Value As String)
        Dim prms(5) As SqlParameter
        prms(0) = New SqlParameter("@AccountID", UserID)
        prms(1) = New SqlParameter("@Property", UserProperty)
        prms(2) = New SqlParameter("@Value", Value)
        prms(3) = New SqlParameter("@ModifiedDate", Date.Now)
        prms(4) = New SqlParameter("@CreationDate", Date.Now)

        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "AccountProperty_Insert", _
            prms(0), _
            prms(1), _
            prms(2), _
            prms(3), _
            prms(4))
        Finally
            m_Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The account id and property name select the row. Only the value and ModifiedDate are sent as
    ''' changes.
    ''' </summary>
    Sub Update(ByVal UserID As Integer, ByVal UserProperty As String, ByVal Value As String)
        Dim prms(4) As SqlParameter
        prms(0) = New SqlParameter("@AccountID", UserID)
        prms(1) = New SqlParameter("@Property", UserProperty)
        prms(2) = New SqlParameter("@Value", Value)
        prms(3) = New SqlParameter("@ModifiedDate", Date.Now)

        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "AccountProperty_Update", _
            prms(0), _
            prms(1), _
            prms(2), _
            prms(3))
        Finally
            m_Connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sends only the account id to AccountProperty_Remove, whereas RemoveProperty also sends a
    ''' property name.
    ''' </summary>
    Sub Remove(ByVal UserID As Integer)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "AccountProperty_Remove", _
               New SqlParameter("@AccountID", UserID))
        Finally
            m_Connection.Close()
        End Try
    End Sub

    Sub RemoveProperty(ByVal UserID As Integer, ByVal Userproperty As String)
        Dim prms(2) As SqlParameter
        prms(0) = New SqlParameter("@AccountID", UserID)
        prms(1) = New SqlParameter("@Property", Userproperty)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "AccountProperty_RemoveProperty", _
                                      prms(0), _
                                      prms(1))
        Finally
            m_Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than an empty table when no row matches, so callers must check for
    ''' Nothing. The Return inside Try still runs the Finally, so the connection is closed first.
    ''' </summary>
    Function GetValue(ByVal UserID As Integer, ByVal UserProperty As String) As DataTable
        Dim prms(2) As SqlParameter
        prms(0) = New SqlParameter("@AccountID", UserID)
        prms(1) = New SqlParameter("@Property", UserProperty)
        Try
            Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, "AccountProperty_GetValue", prms(0), prms(1))
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return Nothing
            End If
        Finally
            m_Connection.Close()
        End Try
    End Function

End Class
End Namespace
