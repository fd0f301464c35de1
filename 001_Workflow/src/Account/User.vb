Imports System.Data
Imports System.Data.SqlClient
Imports DAL
Imports System.Web.Security

Namespace Account
''' <summary>
''' Account data access: each member runs one stored procedure or SQL text on the connection given
''' to the constructor and returns the first result table, a single value or nothing. Most members
''' close that shared connection in a Finally block, so it is closed after those calls whether they
''' succeed or throw.
''' </summary>
Public Class User
    ''' <summary>
    ''' The caller's connection, shared by every member; this class closes it in many members but
    ''' never opens or disposes of it.
    ''' </summary>
    Private m_Connection As SqlConnection
    ''' <summary>
    ''' The last failure text, read through Message. Update sets it on an exception and
    ''' Authenticated sets it on a failed login. Nothing clears it, so it can still hold a message
    ''' from an earlier call.
    ''' </summary>
    Private m_ErrorMsg As String
    Sub New(ByVal Connection As SqlConnection)
        m_Connection = Connection
    End Sub

    ''' <summary>
    ''' Only the SHA1 hex hash from FormsAuthentication is sent as the password. Authenticated
    ''' compares against this same form for rows that lack the "Old@" marker. Both dates come from
    ''' separate Date.Now reads, so they can differ by a few ticks.
    ''' </summary>
    Sub Insert(ByVal UserName As String, ByVal Password As String, ByVal Email As String)
        Dim prms(5) As SqlParameter
        prms(0) = New SqlParameter("@UserName", UserName)
        prms(1) = New SqlParameter("@Email", Email)
        prms(2) = New SqlParameter("@ModifiedDate", Date.Now)
        prms(3) = New SqlParameter("@CreationDate", Date.Now)
        prms(4) = New SqlParameter("@Password", FormsAuthentication.HashPasswordForStoringInConfigFile(Password, "SHA1"))

        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "Account_Insert", _
            prms(0), _
            prms(1), _
            prms(2), _
            prms(3), _
            prms(4))
        Finally
            ' Runs even when the insert throws, so the connection is closed either way.
            m_Connection.Close()
        End Try

    End Sub

    Sub Update(ByVal UserId As Integer, ByVal UserName As String, ByVal Email As String)
        Dim prms(4) As SqlParameter
        prms(0) = New SqlParameter("@UserName", UserName)
        prms(1) = New SqlParameter("@Email", Email)
        prms(2) = New SqlParameter("@ModifiedDate", Date.Now)
        prms(3) = New SqlParameter("@AccountID", UserId)
        Try
            SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "Account_Update", _
             prms(0), _
             prms(1), _
             prms(2), _
             prms(3))
        Catch ex As Exception
            ' The message is stored before the rethrow, so a caller that catches the exception can
            ' also read it through Message.
            m_ErrorMsg = ex.Message
            Throw
        Finally
            m_Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Unlike most members, this one has no Try/Finally, so the connection is not closed here after
    ''' Account_Remove runs.
    ''' </summary>
    Sub Remove(ByVal UserID As Integer)
        SqlHelper.ExecuteNonQuery(m_Connection, CommandType.StoredProcedure, "Account_Remove", _
        New SqlParameter("@Accountid", UserID))
    End Sub

    ''' <summary>
    ''' No return type is declared, so the DataTable comes back as Object and callers must cast it.
    ''' </summary>
    ReadOnly Property GetUsers()
        Get
            Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Account_GetAccounts")
            Return ds.Tables(0)
        End Get
    End Property

    ''' <summary>
    ''' This is the Default property, so an instance can be indexed directly: users(5) fetches
    ''' account 5. It returns Nothing, not an empty table, when no row matches, so callers must test
    ''' for Nothing before using the result.
    ''' </summary>
    Default ReadOnly Property GetUserForId(ByVal UserID As Integer)
        Get
            Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Account_GetAccountForID", _
             New SqlParameter("@Accountid", UserID))
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Course falls back to 1 when the caller omits it.
    ''' </summary>
    ReadOnly Property GetUserSubject(ByVal UserName As String, Optional ByVal Course As Integer = 1)
        Get
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Account_GetSubject", _
                                                             New SqlParameter("@Username", UserName), New SqlParameter("@Course", Course))
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ReadOnly Property GetCoursesByProject(ByVal UserProject As Integer)
        Get
            Try

                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Account_GetCoursesByProject", _
                                                             New SqlParameter("@ProjectId", UserProject))
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Sends the user name, project and course as three named parameters to
    ''' Account_GetSubjectByProject and returns its first table.
    ''' </summary>
    ReadOnly Property GetUserSubjectsByProject(ByVal UserName As String, ByVal UserProject As Integer, ByVal CourseId As Integer)
        Get
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Account_GetSubjectByProject", _
                                                             New SqlParameter("@Username", UserName), New SqlParameter("@UserProject", UserProject), New SqlParameter("@Course", CourseId))
                Return ds.Tables(0)

            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Uses fixed SQL text rather than a stored procedure, and returns every column of subjects3
    ''' sorted by subject.
    ''' </summary>
    ReadOnly Property GetSubjects()
        Get
            Dim Proc As String = "SELECT * FROM subjects3  order by subject"
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, Proc)
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ReadOnly Property GetThemes()
        Get
            ' DISTINCT collapses repeated Id_Theme/Theme pairs, for example a theme stored once
            ' for each course.
            Dim Proc As String = "SELECT DISTINCT Id_Theme, Theme FROM themes  order by theme"
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, Proc)
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property

    ReadOnly Property GetThemes(ByVal ProjectId As Integer)
        Get
            ' ProjectId is an Integer, so the concatenated text is numeric: ProjectId 3 gives "...
            ' Where Id_project=3 order by theme".
            Dim Proc As String = "SELECT DISTINCT Id_Theme, Theme FROM themes Where Id_project=" & ProjectId & " order by theme"
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, Proc)
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ReadOnly Property GetThemes(ByVal ProjectId As Integer, ByVal CourseId As Integer)
        Get
            ' For example, ProjectId 3 and CourseId 7 give "Where Id_project=3 And Id_course=7".
            Dim Proc As String = "SELECT DISTINCT Id_Theme, Theme FROM themes Where Id_project=" & ProjectId & " And Id_course=" & CourseId & " order by theme"
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, Proc)
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property

    ReadOnly Property GetThemesBySubjectID(ByVal CourseId As Integer, ByVal Subjectid As Integer)
        Get
            Dim Proc As String = "SELECT * FROM themes  where id_course=@courseId and id_subject=@SubjectId order by theme"
            Try
                ' The parameters are passed in a different order from where they appear in the SQL
                ' text. SqlParameter binds by name, so the order does not matter.
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, Proc, New SqlParameter("@SubjectId", Subjectid), New SqlParameter("@CourseId", CourseId))
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property

    ReadOnly Property GetThemesBySubjectID(ByVal ProjectId As Integer, ByVal CourseId As Integer, ByVal Subjectid As Integer)
        Get
            ' This overload adds a project filter to the course/subject filter. It returns every
            ' column without DISTINCT, unlike GetThemes.
            Dim Proc As String = "SELECT * FROM themes  where id_project=@ProjectId and  id_course=@courseId and id_subject=@SubjectId order by theme"
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, Proc, New SqlParameter("@SubjectId", Subjectid), New SqlParameter("@CourseId", CourseId), New SqlParameter("@ProjectId", ProjectId))
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property


    ReadOnly Property GetSubTopics()
        Get
            Dim Proc As String = "SELECT SubTopicId, SubTopic FROM SubTopics order by SubTopic"
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, Proc)
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ReadOnly Property GetSubTopicsByTopicId(ByVal TopicId As Integer)
        Get
            ' TopicId is passed as a named parameter, so only that topic's sub-topics come back,
            ' sorted by name.
            Dim Proc As String = "SELECT SubTopicId, SubTopic FROM SubTopics where TopicId=@TopicId order by SubTopic"
            Try
                Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.Text, Proc, New SqlParameter("@TopicId", TopicId))
                Return ds.Tables(0)
            Finally
                m_Connection.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns -1 when Account_GetSubjectById yields no row. Otherwise it returns the ID_Subject of
    ''' the first row, converted implicitly to Integer.
    ''' </summary>
    ReadOnly Property GetUserSubjectById(ByVal UserName As String)
        Get
            Dim Id As Integer = -1
            Try
                Dim reader As SqlDataReader = SqlHelper.ExecuteReader(m_Connection, CommandType.StoredProcedure, "Account_GetSubjectById", _
                                                                New SqlParameter("@Username", UserName))
                If reader.Read Then
                    Id = reader("ID_Subject")
                    ' A Return inside Try still runs the Finally, so the connection is closed
                    ' before the value reaches the caller.
                    Return Id
                End If
            Finally
                m_Connection.Close()
            End Try
            Return Id
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as GetUserSubjectById, but AccountID goes through Convert.ToInt32. -1 means the
    ''' user name was not found.
    ''' </summary>
    ReadOnly Property GetUserId(ByVal UserName As String)
        Get
            Dim Id As Integer = -1
            Try
                Dim reader As SqlDataReader = SqlHelper.ExecuteReader(m_Connection, CommandType.StoredProcedure, "Account_GetAccountID", _
                                                                New SqlParameter("@Username", UserName))
                If reader.Read Then
                    Id = Convert.ToInt32(reader("AccountID"))
                    Return Id
                End If
            Finally
                m_Connection.Close()
            End Try
            Return Id
        End Get
    End Property

    ''' <summary>
    ''' True when Account_Exist returns at least one row. The connection is left as it is
    ''' afterwards.
    ''' </summary>
    Function Exist(ByVal UserID As Integer) As Boolean
        Dim ds As DataSet = SqlHelper.ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Account_Exist", _
        New SqlParameter("@Accountid", UserID))
        Return ds.Tables(0).Rows.Count > 0
    End Function

    ReadOnly Property Message() As String
        Get
            Return m_ErrorMsg
        End Get
    End Property

    ''' <summary>
    ''' Looks up the stored password by user name and accepts one of two formats. Only the first row
    ''' read is checked. On failure, Message distinguishes an unknown user from a wrong password.
    ''' </summary>
    Function Authenticated(ByVal username As String, ByVal password As String) As Boolean

        Dim blnReturnValue As Boolean = False
        Try
            Dim prms(1) As SqlParameter
            prms(0) = New SqlParameter("@Username", username)
            Dim reader As SqlDataReader = SqlHelper.ExecuteReader(m_Connection, CommandType.StoredProcedure, "Account_Authenticated", prms)
            If reader.Read Then
                Dim UserPassword As String = reader("Password")
                ' Legacy format: a stored value containing "Old@" is split at its first '@' into
                ' two parts, and the remainder is compared as plain text. For example, "Old@abc"
                ' splits into "Old" and "abc", so the password "abc" passes.
                If UserPassword.IndexOf("Old@") > -1 Then
                    Dim resultSplit = UserPassword.Split(New [Char]() {"@"c}, 2)
                    If resultSplit(1) = password Then
                        blnReturnValue = True
                    Else
                        m_ErrorMsg = "Invalid password"
                        blnReturnValue = False
                    End If
                Else
                    ' Otherwise the given password is hashed the same way Insert hashes it, and
                    ' the two strings must match exactly.
                    If UserPassword = FormsAuthentication.HashPasswordForStoringInConfigFile(password, "SHA1") Then
                        blnReturnValue = True
                    Else
                        m_ErrorMsg = "Invalid password"
                    End If
                End If
            Else
                ' An unknown user gives a different message from a bad password, so callers can
                ' tell which check failed.
                m_ErrorMsg = "Invalid Username"

                blnReturnValue = False
            End If
        Finally
            m_Connection.Close()
        End Try
        Return blnReturnValue
    End Function

    Function Authenticated(ByVal username As String, ByVal password As String, ByVal project As Integer) As Boolean

        Dim blnReturnValue As Boolean = False
        Try
            Dim prms(2) As SqlParameter
            prms(0) = New SqlParameter("@Username", username)
            prms(1) = New SqlParameter("@ProjectId", project)
            Dim reader As SqlDataReader = SqlHelper.ExecuteReader(m_Connection, CommandType.StoredProcedure, "Account_Authenticated", _
                                                  prms)
            If reader.Read Then
                Dim UserPassword As String = reader("Password")
                If UserPassword.IndexOf("Old@") > -1 Then
                    Dim resultSplit = UserPassword.Split(New [Char]() {"@"c}, 2)
                    If resultSplit(1) = password Then
                        blnReturnValue = True
                    Else
                        m_ErrorMsg = "Invalid password"
                        blnReturnValue = False
                    End If
                Else
                    If UserPassword = FormsAuthentication.HashPasswordForStoringInConfigFile(password, "SHA1") Then
                        blnReturnValue = True
                    Else
                        m_ErrorMsg = "Invalid password"
                    End If
                End If
            Else
                m_ErrorMsg = "Invalid Username"

                blnReturnValue = False
            End If
        Finally
            m_Connection.Close()
        End Try
        Return blnReturnValue
    End Function
End Class
End Namespace
