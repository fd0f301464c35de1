' Reads and stores contact messages through a supplied SqlConnection. GetList returns all dev_mail
' rows ordered by Id_Mail, and Insert passes a sender's name, email and message to a stored
' procedure. Both close the connection when done.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports DAL

Namespace Common.ScoilHelper
Public Class Mail
    Private m_Connection As SqlClient.SqlConnection
    Private m_ErrorMsg As String

    Sub New(ByVal Connection As SqlClient.SqlConnection)
        m_Connection = Connection
    End Sub

    Public ReadOnly Property GetList()
        Get
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from dev_mail order by Id_Mail")
                ' When the table is empty, the property yields Nothing, not an empty table.
                If ds.Tables(0).Rows.Count > 0 Then
                    Return ds.Tables(0)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            Finally
                m_Connection.Close()
            End Try

        End Get
    End Property

    Public Function Insert(ByVal Sender_name As String, ByVal Sender_email As String, ByVal Sender_message As String)

        Dim Param(9) As SqlClient.SqlParameter
        Param(0) = New SqlClient.SqlParameter("@Name", Sender_name)
        Param(1) = New SqlClient.SqlParameter("@Email", Sender_email)
        Param(2) = New SqlClient.SqlParameter("@Message", Sender_message)
        Try
            ' Failures surface as a plain Exception with only the message, and the function
            ' returns no value either way.
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "dev_mail_Insert", Param)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
    End Function
End Class
End Namespace
