' Wraps the article tables behind one supplied SqlConnection. The read members return a DataTable
' from an inline query or a stored procedure, and Update and Insert run stored procedures through
' SqlHelper. Every member closes the shared connection in its Finally block, whatever the outcome.
' Any failure is rethrown as a plain Exception carrying only the original message. The read
' members return Nothing when no row matches.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports DAL

Namespace Common.ScoilHelper
Public Class Article
    ''' <summary>
    ''' Supplied by the caller and shared by every member, and each call closes it on exit.
    ''' </summary>
    Private m_Connection As SqlClient.SqlConnection
    Private m_ErrorMsg As String

    Sub New(ByVal Connection As SqlClient.SqlConnection)
        m_Connection = Connection

    End Sub

    Public ReadOnly Property GetList()
        Get
            ' This is an inner join, so an article whose Id_Topic has no topic row is left out,
            ' and the topic name comes back in the column Expr1.
            Dim sSQL As String = "SELECT ixvadex_admin.dev_articles.*, ixvadex_admin.dev_topics.Topic AS Expr1 " & _
         "FROM ixvadex_admin.dev_articles " & _
         "INNER JOIN ixvadex_admin.dev_topics " & _
         "ON ixvadex_admin.dev_articles.Id_Topic = ixvadex_admin.dev_topics.Id_Topic " & _
         "ORDER BY ixvadex_admin.dev_articles.Id_Article "
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, sSQL)
                ' With zero rows the Get falls through, and the untyped property yields Nothing
                ' rather than an empty table.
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

    Default Public ReadOnly Property GetListByTopic(ByVal TopicID As Integer)
        Get
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, _
                                                             "ixvadex_admin.dev_Articles_GetListByTopic", New SqlParameter("@TopicId", TopicID))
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

    Public ReadOnly Property GetById(ByVal ArticleID As Integer)
        Get
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, _
                                                             "ixvadex_admin.dev_Articles_GetById", New SqlParameter("@ArticleID", ArticleID))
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

    ''' <summary>
    ''' Sends body, pages, title and id to the update procedure; nothing is assigned to the function
    ''' result, so callers get Nothing.
    ''' </summary>
    Public Function Update(ByVal ArticleID As Integer, ByVal Body As String, ByVal Title As String, ByVal Pages As String)

        Dim Param(5) As SqlClient.SqlParameter
        Param(0) = New SqlClient.SqlParameter("@Body", Body)
        Param(1) = New SqlClient.SqlParameter("@Pages", Pages)
        Param(3) = New SqlClient.SqlParameter("@Title", Title)
        Param(4) = New SqlClient.SqlParameter("@ID_Article", ArticleID)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "ixvadex_admin.dev_Articles_Update", Param)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Author and Topic are passed as integer ids, and the four parameters fill the array exactly.
    ''' </summary>
    Public Function Insert(ByVal Body As String, ByVal Author As Integer, ByVal Topic As Integer, ByVal Title As String)

        Dim Param(3) As SqlClient.SqlParameter
        Param(0) = New SqlClient.SqlParameter("@Body", Body)
        Param(1) = New SqlClient.SqlParameter("@Author", Author)
        Param(2) = New SqlClient.SqlParameter("@Topic", Topic)
        Param(3) = New SqlClient.SqlParameter("@Title", Title)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "ixvadex_admin.dev_article_Insert", Param)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
    End Function

End Class
End Namespace
