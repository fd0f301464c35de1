Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports DAL

Namespace QuizHelper
''' <summary>
''' Quizzes with their questions, answers and scores. Most members close the supplied connection
''' when they finish. GetList, GetQuizById and GetQuizNbQuestions do not.
''' </summary>
Public Class Quiz
    Private m_Connection As SqlClient.SqlConnection
    Private m_ErrorMsg As String

    Sub New(ByVal Connection As SqlClient.SqlConnection)
        m_Connection = Connection
    End Sub

    'a list of stored quizzes queried from db
    Public ReadOnly Property GetList()
        Get
            ' Lists the newest quiz first. Unlike the members below, this returns an empty table
            ' rather than Nothing when there are no rows. Exceptions pass through unchanged.
            Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select IdQuiz, Title, Created from Quiz order by Created DESC")
            Return ds.Tables(0)
        End Get
    End Property

    'Select a specific quiz
    Default Public ReadOnly Property GetQuizById(ByVal IdQuiz As Integer)
        Get
            ' As the Default property, quiz(3) is shorthand for GetQuizById(3).
            Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from Quiz where IdQuiz=@IdQuiz", New SqlParameter("@IdQuiz", IdQuiz))
            Return ds.Tables(0)
        End Get
    End Property

    Public ReadOnly Property GetQuizNbQuestions(ByVal IdQuiz As Integer) As Integer
        Get
            ' COUNT without GROUP BY always yields one row, so Read succeeds and a quiz with no
            ' questions gives 0. The fallback 1 below is reached only if no row comes back.
            Dim dr As SqlDataReader = SqlHelper.ExecuteReader(m_Connection, CommandType.Text, "Select count(IdQuestion) as NbQuest from Quiz_questions where IdQuiz=@IdQuiz", _
                                                              New SqlParameter("@IdQuiz", IdQuiz))
            Try
                If dr.Read Then
                    Return dr("NbQuest")   'the first qst ind starts from 1
                End If
            Finally
                dr.Close()
            End Try
            Return 1
        End Get
        
    End Property

    Public ReadOnly Property GetQuiz(ByVal SessionID As Integer)
        Get
            Try
                ' Reads archived entries for one session from dev_archives, not from the Quiz
                ' table. The result is Nothing when the session has none.
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from ixvadex_admin.dev_archives where sessionId=@SessionID", New SqlParameter("@SessionID", SessionID))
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

 
    Public ReadOnly Property GetQuestions(ByVal QuizId As Integer)
        Get
            Try
                ' Returns the quiz's archived rows, ordered by sessionId. The result is Nothing
                ' when there are none.
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from ixvadex_admin.dev_archives where IdQuiz=@QuizId order by sessionId", New SqlParameter("@QuizId", QuizId))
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

    Public ReadOnly Property GetQuestionById(ByVal QuizId As Integer, ByVal QuestionId As Integer)
        Get
            Try
                ' A question is looked up by the pair of quiz id and question id. The result is
                ' Nothing when the pair matches no row.
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from Quiz_questions where idquestion=@QuestionId and IdQuiz=@QuizId", _
                                                             New SqlParameter("@QuestionId", QuestionId), New SqlParameter("@QuizId", QuizId))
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

    Public ReadOnly Property GetAnswers(ByVal QuizId As Integer, ByVal QuestionId As Integer) As DataTable
        Get
            Try
                ' Answers come in IdAnswer order, which SaveAnswer sets through AnswerId. The
                ' result is Nothing when the question has no answers.
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from Quiz_answers where Idquiz=@IdQuiz and IdQuestion=@IdQuestion order by IdAnswer ", _
                                                             New SqlParameter("@IdQuiz", QuizId), New SqlParameter("@IdQuestion", QuestionId))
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

    Public ReadOnly Property GetScores(ByVal QuizId As Integer) As DataTable
        Get
            Try
                ' Scores come in IdScore order. The result is Nothing when the quiz has none.
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, "Select * from Quiz_scores where Idquiz=@IdQuiz order by IdScore ", _
                                                             New SqlParameter("@IdQuiz", QuizId))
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

    Public Sub Delete(ByVal IdQuiz As Integer)
        'reset all questions from selected quiz
        'Manipulating
        Dim Param(1) As SqlClient.SqlParameter

        'Set values when adding item
        'param is the array, "@COL1" is the name of the parameter, the second part (COL1) is the value to be asigned to this param
        Param(0) = New SqlClient.SqlParameter("@IdQuiz", IdQuiz)
        Try
            ' The whole removal is done by quiz_delete in one call.
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "quiz_delete", Param)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
    End Sub

    Public Function InsertQuiz(ByVal Title As String, ByVal Description As String, ByVal ClassLevel As Integer, ByVal Subject As Integer, ByVal QuizId As Integer) As Integer
        'Manipulating
        Dim Param(7) As SqlClient.SqlParameter

        'Set values when adding item
        'param is the array, "@COL1" is the name of the parameter, the second part (COL1) is the value to be asigned to this param
        Param(0) = New SqlClient.SqlParameter("@Title", Title)
        Param(1) = New SqlClient.SqlParameter("@Description", Description)
        Param(2) = New SqlClient.SqlParameter("@ClassLevel", ClassLevel)
        Param(3) = New SqlClient.SqlParameter("@Subject", Subject)
        Param(4) = New SqlClient.SqlParameter("@NewId", SqlDbType.BigInt)
        Param(4).Direction = ParameterDirection.Output
        ' Topic is always sent as 1, whichever quiz is being saved.
        Param(5) = New SqlClient.SqlParameter("@Topic", 1)
        Param(6) = New SqlClient.SqlParameter("@QuizId", QuizId)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "quiz_insert", Param)
            ' The BigInt id is turned into text and then implicitly into Integer, so an id above
            ' 2147483647 overflows here.
            InsertQuiz = Param(4).Value.ToString
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
        
    End Function

    Public Function SaveQuestion(ByVal QuizId As Integer, ByVal QuestionId As Integer, ByVal Question As String, ByVal CommentAnswer As String) As Integer
        'Manipulating
        Dim Param(5) As SqlClient.SqlParameter

        'Set values when adding item
        'param is the array, "@COL1" is the name of the parameter, the second part (COL1) is the value to be asigned to this param
        Param(0) = New SqlClient.SqlParameter("@Idquiz", QuizId)
        Param(1) = New SqlClient.SqlParameter("@Idquestion", QuestionId)
        Param(2) = New SqlClient.SqlParameter("@Question", Question)
        Param(3) = New SqlClient.SqlParameter("@CommentAnswer", CommentAnswer)

        Try
            ' The function result is never assigned, so callers always get 0.
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "Quiz_questions_insert", Param)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try

    End Function

    Public Function SaveAnswer(ByVal QuizId As Integer, ByVal QuestionId As Integer, ByVal AnswerId As Integer, ByVal Answer As String, ByVal CorrectAnswer As Integer)
        'Manipulating
        Dim Param(5) As SqlClient.SqlParameter

        'Set values when adding item
        'param is the array, "@COL1" is the name of the parameter, the second part (COL1) is the value to be asigned to this param
        Param(0) = New SqlClient.SqlParameter("@Idquiz", QuizId)
        Param(1) = New SqlClient.SqlParameter("@Idquestion", QuestionId)
        Param(2) = New SqlClient.SqlParameter("@AnswerId", AnswerId)
        Param(3) = New SqlClient.SqlParameter("@Answer", Answer)
        Param(4) = New SqlClient.SqlParameter("@CorrectAnswer", CorrectAnswer)
        Try
            ' CorrectAnswer is passed as the integer given. The function returns Nothing.
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "Quiz_answer_insert", Param)
            
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try
        

    End Function

    Public Function SaveScore(ByVal QuizId As Integer, ByVal IdScore As Integer, ByVal Score As Integer, ByVal CommentScore As String)
        'Manipulating
        Dim Param(4) As SqlClient.SqlParameter

        'Set values when adding item
        'param is the array, "@COL1" is the name of the parameter, the second part (COL1) is the value to be asigned to this param
        Param(0) = New SqlClient.SqlParameter("@Idquiz", QuizId)
        Param(1) = New SqlClient.SqlParameter("@IdScore", IdScore)
        Param(2) = New SqlClient.SqlParameter("@Score", Score)
        Param(3) = New SqlClient.SqlParameter("@CommentScore", CommentScore)
        Try
            ' Returns Nothing. A failed insert shows only as the rethrown Exception.
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "Quiz_score_insert", Param)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try

    End Function

End Class
End Namespace
