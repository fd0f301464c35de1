' Reads recent forum posts through a supplied SqlConnection, closing it after the query and
' rethrowing failures as a plain Exception with only the message.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports DAL

Namespace Common.ScoilHelper
Public Class Forums
    Private m_Connection As SqlClient.SqlConnection
    Private m_ErrorMsg As String

    Sub New(ByVal Connection As SqlClient.SqlConnection)
        m_Connection = Connection
    End Sub

    Public ReadOnly Property GetPosts()
        Get
            Try
                ' Selects only approved posts, newest first, capped at seven rows; with none, the
                ' property yields Nothing.
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select Top 7 PostId,Subject,PostAuthor,PostDate from ixvadex_admin.forums_Posts where Isapproved=1 order by PostDate DESC")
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

  
End Class
End Namespace
