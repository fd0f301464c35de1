' Searches, lists and updates job and book records held in two SQL Server tables, using a
' connection the caller supplies at construction. Each query builds parameterised SQL text and
' runs it through DAL.SqlHelper. It returns a DataTable (or a whole DataSet for the list
' properties), or Nothing when no row comes back. Keyword searches split the input on spaces and
' require every word to appear in Description, optionally narrowed to one exact location. Every
' member closes the shared connection in a Finally block, so it is left closed after each call,
' whether the call succeeded or threw.
Namespace Common.ScoilHelper
Public Class Jobs
    ''' <summary>
    ''' Owned by the caller and shared by every member of this instance; each call closes it when it
    ''' finishes.
    ''' </summary>
    Private m_Connection As SqlClient.SqlConnection
    Private m_ErrorMsg As String
    Public Sub New(ByVal Connection As SqlClient.SqlConnection)
        m_Connection = Connection
    End Sub
    ''' <summary>
    ''' Default property, so an instance can be indexed directly, as in jobs("red car"). It has no
    ''' declared type, so it returns Object: a DataTable holding at least one row, or Nothing.
    ''' </summary>
    Default Public ReadOnly Property GetJobs(ByVal keywords As String, Optional location As String = "")
        Get
            Dim m_DataSet As DataSet
            Dim SQL As String = "Select * from ixvadex_admin.dev_jobs Where "
            Dim arrayWords() As String
            Dim params As New List(Of SqlClient.SqlParameter)
            ' create an array using the <space> to separate each word.
            If keywords.IndexOf(" "c) > -1 Then
                arrayWords = keywords.Split(" "c)
                ' Words are joined with AND, so a row must contain every word. Two spaces in a row
                ' yield an empty word whose pattern "%%" matches any non-null Description.
                For x As Integer = 0 To arrayWords.GetUpperBound(0)
                    If x = 0 Then
                        'loop through the array adding each word
                        SQL = SQL & "(Description LIKE @Word" & x & ") "
                    Else
                        SQL = SQL & "AND (Description LIKE @Word" & x & ") "
                    End If
                    ' The parameter name follows the loop index, so each placeholder pairs with
                    ' its own value, and the words never enter the SQL text itself.
                    params.Add(New SqlClient.SqlParameter("@Word" & x, "%" & arrayWords(x) & "%"))
                Next
            Else
                'there is only one word - just add the word
                SQL = SQL & "(Description LIKE @Word0) "
                ' An empty keywords string also lands here and becomes "%%", matching every
                ' non-null Description. A null keywords value throws at IndexOf before this point.
                params.Add(New SqlClient.SqlParameter("@Word0", "%" & keywords & "%"))
            End If
            ' Location is compared exactly rather than with LIKE, and an empty string adds no
            ' location filter at all.
            If location.Length > 0 Then
                SQL = SQL & "And location=@Location "
                params.Add(New SqlClient.SqlParameter("@Location", location))
            End If
            ' Newest rows come first.
            SQL = SQL & "Order by Created DESC"
            Try
                m_DataSet = DAL.SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, SQL, params.ToArray())
                ' An empty result becomes Nothing rather than an empty table, so callers must test
                ' for Nothing.
                If m_DataSet.Tables(0).Rows.Count > 0 Then
                    Return m_DataSet.Tables(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                ' The new exception carries the original message with the SQL text appended, but
                ' not the original exception or its type.
                Throw New Exception(ex.Message & SQL)
            Finally
                ' Runs after a result, an empty result or a failure alike.
                m_Connection.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the rows whose IdJob equals the argument as a DataTable, or Nothing when none match.
    ''' </summary>
    Public ReadOnly Property GetJobById(ByVal JobId As Integer)
        Get
            Dim m_DataSet As DataSet
            Dim SQL As String = "Select * from ixvadex_admin.dev_jobs Where IdJob=@JobId"

            Try
                m_DataSet = DAL.SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, SQL, New SqlClient.SqlParameter("@JobId", JobId))
                If m_DataSet.Tables(0).Rows.Count > 0 Then
                    Return m_DataSet.Tables(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message & SQL)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Unlike the search properties, this returns the whole DataSet rather than its first table,
    ''' and still returns Nothing when that table is empty.
    ''' </summary>
    Public ReadOnly Property GetJobsList
        Get
            Dim m_DataSet As DataSet
            Dim SQL As String = "Select * from ixvadex_admin.dev_jobs order by created DESC"

            Try
                m_DataSet = DAL.SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, SQL)
                If m_DataSet.Tables(0).Rows.Count > 0 Then
                    Return m_DataSet
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message & SQL)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Calls the stored procedure with the parameter array built below. No return type is declared
    ''' and no value is ever assigned, so the function returns Nothing. Failures are rethrown with
    ''' only the message.
    ''' </summary>
    Public Function Update(ByVal IdJob As Integer, ByVal Description As String, ByVal Title As String)
        Dim myParams(5) As SqlClient.SqlParameter
        myParams(0) = New SqlClient.SqlParameter("@Description", Description)
        myParams(3) = New SqlClient.SqlParameter("@Title", Title)
        myParams(4) = New SqlClient.SqlParameter("@IdJob", IdJob)
        Try
            DAL.SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "ixvadex_admin.dev_Jobs_Update", myParams)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try


    End Function
End Class
''' <summary>
''' Mirrors Jobs against the books table, with the same query flow, return values and connection
''' closing.
''' </summary>
Public Class Books
    Private m_Connection As SqlClient.SqlConnection
    Private m_ErrorMsg As String
    Public Sub New(ByVal Connection As SqlClient.SqlConnection)
        m_Connection = Connection
    End Sub
    ''' <summary>
    ''' Same search as GetJobs, with every space-separated word required in Description, but run
    ''' against dev_books.
    ''' </summary>
    Default Public ReadOnly Property GetBooks(ByVal keywords As String, Optional location As String = "")
        Get
            Dim m_DataSet As DataSet
            Dim SQL As String = "Select * from ixvadex_admin.dev_books Where "
            Dim arrayWords() As String
            Dim params As New List(Of SqlClient.SqlParameter)
            ' create an array using the <space> to separate each word.
            If keywords.IndexOf(" "c) > -1 Then
                arrayWords = keywords.Split(" "c)
                For x As Integer = 0 To arrayWords.GetUpperBound(0)
                    If x = 0 Then
                        'loop through the array adding each word
                        SQL = SQL & "(Description LIKE @Word" & x & ") "
                    Else
                        SQL = SQL & "AND (Description LIKE @Word" & x & ") "
                    End If
                    params.Add(New SqlClient.SqlParameter("@Word" & x, "%" & arrayWords(x) & "%"))
                Next
            Else
                'there is only one word - just add the word
                SQL = SQL & "(Description LIKE @Word0) "
                params.Add(New SqlClient.SqlParameter("@Word0", "%" & keywords & "%"))
            End If
            If location.Length > 0 Then
                SQL = SQL & "And location=@Location "
                params.Add(New SqlClient.SqlParameter("@Location", location))
            End If
            SQL = SQL & "Order by Created DESC"
            Try
                m_DataSet = DAL.SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, SQL, params.ToArray())
                If m_DataSet.Tables(0).Rows.Count > 0 Then
                    Return m_DataSet.Tables(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message & SQL)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Looks up by the Id_Book column and returns a DataTable, or Nothing when no book matches.
    ''' </summary>
    Public ReadOnly Property GetBookById(ByVal IdBook As Integer)
        Get
            Dim m_DataSet As DataSet
            Dim SQL As String = "Select * from ixvadex_admin.dev_books Where Id_Book=@IdBook"

            Try
                m_DataSet = DAL.SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, SQL, New SqlClient.SqlParameter("@IdBook", IdBook))
                If m_DataSet.Tables(0).Rows.Count > 0 Then
                    Return m_DataSet.Tables(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message & SQL)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the whole DataSet of books with the newest first, or Nothing when the table is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property GetBookssList
        Get
            Dim m_DataSet As DataSet
            Dim SQL As String = "Select * from ixvadex_admin.dev_books order by created DESC"

            Try
                m_DataSet = DAL.SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, SQL)
                If m_DataSet.Tables(0).Rows.Count > 0 Then
                    Return m_DataSet
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message & SQL)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    Public Function Update(ByVal IdJob As Integer, ByVal Description As String, ByVal Title As String)
        Dim myParams(5) As SqlClient.SqlParameter
        myParams(0) = New SqlClient.SqlParameter("@Description", Description)
        myParams(3) = New SqlClient.SqlParameter("@Title", Title)
        myParams(4) = New SqlClient.SqlParameter("@IdJob", IdJob)
        Try
            DAL.SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "ixvadex_admin.dev_Books_Update", myParams)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            m_Connection.Close()
        End Try


    End Function
End Class
End Namespace
