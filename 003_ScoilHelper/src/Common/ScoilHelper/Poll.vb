' Reads and updates polls through one supplied SqlConnection. It lists polls, fetches the active
' poll's question with its choices, totals votes, records a vote or survey answer, and inserts
' polls. Most members close the connection in Finally, but GetTotalByChoice leaves it open when it
' hands back a reader, so the caller must finish with that reader. Failures are rethrown as a
' plain Exception carrying only the message.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports DAL

Namespace Common.ScoilHelper
Public Class Poll
    Private m_Connection As SqlClient.SqlConnection
    Private m_ErrorMsg As String

    Sub New(ByVal Connection As SqlClient.SqlConnection)
        m_Connection = Connection
    End Sub

    Public ReadOnly Property GetList()
        Get
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from dev_poll order by id_poll")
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

    Public ReadOnly Property GetPoll()
        Get
            Try
                ' This is an inner join filtered on poll_active = 1, so each answer row of an
                ' active poll repeats its poll_question, and rows come in id_choice order.
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "SELECT  ixvadex_admin.dev_poll_answers.choice, ixvadex_admin.dev_poll.poll_question, ixvadex_admin.dev_poll_answers.id_choice FROM ixvadex_admin.dev_poll INNER JOIN  ixvadex_admin.dev_poll_answers ON ixvadex_admin.dev_poll.id_poll = ixvadex_admin.dev_poll_answers.id_poll WHERE (ixvadex_admin.dev_poll.poll_active = 1) ORDER BY ixvadex_admin.dev_poll_answers.id_choice")
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Returns the whole DataSet rather than its first table, unlike GetList, or
                    ' Nothing when no active poll has answers.
                    Return ds
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            Finally
                m_Connection.Close()
            End Try

        End Get
    End Property

    Public Function GetTotalVotes() As Integer
        Try
            ' Sums vote over the answers of active polls only. ISNULL turns the NULL sum of no
            ' such answers into 0.
            Dim dr As SqlDataReader = SqlHelper.ExecuteReader(m_Connection, CommandType.Text, "SELECT ISNULL(SUM(dev_poll_answers.vote), 0) AS totVotes " & _
            " FROM  dev_poll INNER JOIN  dev_poll_answers ON dev_poll.id_poll = dev_poll_answers.id_poll WHERE (dev_poll.poll_active = 1)")

            ' The aggregate always yields one row, so Read succeeds, and the name lookup finds the
            ' totVotes alias despite the different case.
            If dr.Read Then
                Return CInt(dr("Totvotes"))
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)

        Finally
            m_Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' A returned open reader holds the connection: the caller must read it and close it. When
    ''' no active poll has answers, or the query fails, the connection is closed here.
    ''' </summary>
    Public ReadOnly Property GetTotalByChoice()
        Get
            ' The Finally is left empty so that a returned reader keeps the connection open; the
            ' closes are written on the no-rows and failure paths instead.
            Try
                Dim dr As SqlDataReader = SqlHelper.ExecuteReader(m_Connection, CommandType.Text, "SELECT dev_poll_answers.choice, dev_poll_answers.vote " & _
        "FROM  dev_poll INNER JOIN  dev_poll_answers ON dev_poll.id_poll = dev_poll_answers.id_poll WHERE (dev_poll.poll_active = 1)")
                If dr.HasRows Then
                    Return dr
                End If
                ' Reached only when the query has no rows: the reader is closed before its
                ' connection, and the property yields Nothing.
                dr.Close()
                m_Connection.Close()
            Catch ex As Exception
                m_Connection.Close()
                Throw New Exception(ex.Message)
            Finally

            End Try

        End Get
    End Property

    ''' <summary>
    ''' The body and author id go to the insert procedure, and the result is Nothing.
    ''' </summary>
    Public Function Insert(ByVal Body As String, ByVal Author As Integer)

        Dim Param(2) As SqlClient.SqlParameter
        Param(0) = New SqlClient.SqlParameter("@Body", Body)
        Param(1) = New SqlClient.SqlParameter("@Author", Author)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "dev_poll_Insert", Param)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
    End Function

    Public Function Vote(ByVal Uservote As Integer)
        Dim Param(1) As SqlClient.SqlParameter
        Param(0) = New SqlClient.SqlParameter("@Vote", Uservote)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "dev_poll_Vote", Param)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
    End Function

    Public Function Survey(ByVal Uservote As Integer, ByVal Choice As String, ByVal UserId As Integer, ByVal nbVote As Integer)
        Dim Param(5) As SqlClient.SqlParameter
        Param(0) = New SqlClient.SqlParameter("@Vote", Uservote)
        Param(1) = New SqlClient.SqlParameter("@Choice", Choice)
        Param(2) = New SqlClient.SqlParameter("@UserId", UserId)
        Param(3) = New SqlClient.SqlParameter("@SurveyDone", SqlDbType.BigInt)
        Param(3).Direction = ParameterDirection.Output
        Param(4) = New SqlClient.SqlParameter("@NbVote", nbVote)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "dev_survey_Vote", Param)
            ' Output values are set only after the command runs. A DBNull result makes the
            ' function return Nothing; otherwise it returns the boxed value.
            If Param(3).Value IsNot DBNull.Value Then
                Return Param(3).Value
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
    End Function
End Class
End Namespace
