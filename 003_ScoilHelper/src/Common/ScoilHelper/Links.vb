' Serves the link list, and the topic list with article counts, from inline queries over one
' supplied SqlConnection. Both properties return a DataTable, or Nothing when the query yields no
' rows. Both close the connection in Finally.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports DAL

Namespace Common.ScoilHelper
Public Class Links
    Private m_Connection As SqlClient.SqlConnection
    Private m_ErrorMsg As String

    Sub New(ByVal Connection As SqlClient.SqlConnection)
        m_Connection = Connection
    End Sub

    Public ReadOnly Property GetLinks()
        Get
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from ixvadex_admin.dev_links order by Id_Link")
                If ds.Tables(0).Rows.Count > 0 Then
                    Return ds.Tables(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            Finally
                m_Connection.Close()
            End Try

        End Get
    End Property

    Public ReadOnly Property GetTopics()
        Get
            ' The left outer join keeps topics with no articles, and COUNT skips the NULL
            ' Id_Article. So such a topic shows NbArticles 0, while one with three articles shows
            ' 3.
            Dim sSQL As String = "SELECT ixvadex_admin.dev_topics.Id_Topic, ixvadex_admin.dev_topics.Topic, COUNT(ixvadex_admin.dev_articles.Id_Article) AS NbArticles" & _
            " FROM ixvadex_admin.dev_topics LEFT OUTER JOIN ixvadex_admin.dev_articles ON ixvadex_admin.dev_topics.Id_Topic = ixvadex_admin.dev_articles.Id_Topic" & _
            " GROUP BY ixvadex_admin.dev_topics.Id_Topic, ixvadex_admin.dev_topics.Topic ORDER BY ixvadex_admin.dev_topics.Id_Topic "

            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, sSQL)
                If ds.Tables(0).Rows.Count > 0 Then
                    Return ds.Tables(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            Finally
                ' Runs after either Return, so the connection is closed before the caller reads
                ' the table.
                m_Connection.Close()
            End Try

        End Get
       
    End Property

End Class
End Namespace
