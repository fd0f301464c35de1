Imports System.Data.SqlClient
Imports System.Web
Imports Workflow.Account
Imports Workflow.ResKit
Imports Workflow.Roles
Imports Xunit

''' <summary>
''' The class fixture gives all tests in this class one shared WorkflowDb, so they all write into
''' the same database. Each test uses its own user names, so a lookup by name finds one row.
''' </summary>
Public Class WorkflowTests
    Implements IClassFixture(Of WorkflowDb)
    Private ReadOnly db As WorkflowDb

    Sub New(ByVal db As WorkflowDb)
        Me.db = db
    End Sub

    ''' <summary>
    ''' The new AccountID is read back by name because the result of Insert is not used. The e-mail
    ''' is made from the name.
    ''' </summary>
    Private Function NewUser(ByVal name As String, Optional ByVal password As String = "pw") As Integer
        Call New User(db.Cn()).Insert(name, password, name & "@x.org")
        Return db.Sql("SELECT AccountID FROM Accounts WHERE UserName=@p0", name)
    End Function

    Private Function NewRow(ByVal insert As String, ByVal ParamArray values() As Object) As Integer
        ' Appending SCOPE_IDENTITY makes the batch's scalar result the identity of the row just
        ' inserted. The values array is passed on as @p0, @p1 and so on.
        Return db.Sql(insert & "; SELECT SCOPE_IDENTITY()", values)
    End Function

    <Fact> Sub UserCreateUpdateListRemove()
        Dim id = NewUser("ann")
        ' The stored password must equal this fixed digest, not the "pw" that was given.
        Assert.Equal("1A2F35916CFDEA5DD0FE9DD08F86D761A1139409", db.Sql("SELECT Password FROM Accounts WHERE AccountID=@p0", id))
        Dim u As New User(db.Cn())
        u.Update(id, "anna", "anna@x.org")
        Assert.Equal("anna@x.org", u(id).Rows(0)("Email"))
        ' A null user name makes the update fail in SQL. The exception still reaches the caller,
        ' and the instance's Message must then hold the same text.
        Dim failed = Assert.ThrowsAny(Of SqlException)(Sub() u.Update(id, Nothing, "anna@x.org"))
        Assert.Equal(failed.Message, u.Message)
        Assert.Equal(1, u.GetUsers.Select("UserName='anna'").Length)
        Assert.True(u.Exist(id))
        u.Remove(id)
        Assert.False(u.Exist(id))
    End Sub

    <Fact> Sub LogOnBothOverloads()
        Dim id = NewUser("bob", "secret")
        ' Links bob to project 3, so the three-argument overload, which also checks a project, can
        ' succeed.
        db.Sql("INSERT INTO AccountProjects (AccountID, ProjectID) VALUES (@p0, 3)", id)
        Dim u As New User(db.Cn())
        Assert.True(u.Authenticated("bob", "secret"))
        Assert.True(u.Authenticated("bob", "secret", 3))
    End Sub

    <Fact> Sub OldPlainPassword()
        Dim id = NewUser("carl")
        ' Stores a value in the "Old@" form. The asserts expect the part after the first "@" to
        ' act as the password, so "plain" passes and the whole stored string fails.
        db.Sql("UPDATE Accounts SET Password='Old@plain' WHERE AccountID=@p0", id)
        Dim u As New User(db.Cn())
        Assert.True(u.Authenticated("carl", "plain"))
        Assert.False(u.Authenticated("carl", "Old@plain"))
        Assert.Equal("Invalid password", u.Message)
        ' A password that itself contains "@" must still work, so only the whole remainder "pa@ss"
        ' is accepted.
        db.Sql("UPDATE Accounts SET Password='Old@pa@ss' WHERE AccountID=@p0", NewUser("cora"))
        Assert.True(u.Authenticated("cora", "pa@ss"))
        Assert.False(u.Authenticated("cora", "pa"))
    End Sub

    <Fact> Sub WrongPassword()
        NewUser("dora", "right")
        Dim u As New User(db.Cn())
        Assert.False(u.Authenticated("dora", "wrong"))
        Assert.Equal("Invalid password", u.Message)
    End Sub

    <Fact> Sub InvalidUsername()
        NewUser("eve")
        Dim u As New User(db.Cn())
        Dim v As New User(db.Cn())
        Assert.False(u.Authenticated("nobody", "pw"))
        Assert.Equal("Invalid Username", u.Message)
        ' A real user with unlinked project 99 gets the same "Invalid Username" message as an
        ' unknown name. Two instances keep each Message tied to its own call.
        Assert.False(v.Authenticated("eve", "pw", 99))
        Assert.Equal("Invalid Username", v.Message)
    End Sub

    <Fact> Sub MissingAccountGivesNothing()
        Dim u As New User(db.Cn())
        ' The default property returns Nothing, not an empty table, for an account that doesn't
        ' exist.
        Assert.Null(u(-1))
        Assert.Null(New Userproperty(db.Cn()).GetValue(-1, "Theme"))
    End Sub

    <Fact> Sub UserIdAndSubjectId()
        Dim id = NewUser("fay")
        db.Sql("INSERT INTO AccountSubjects (AccountID, ID_Subject, ID_Course, ID_Project) VALUES (@p0, 42, 1, 1)", id)
        Dim u As New User(db.Cn())
        Assert.Equal(id, u.GetUserId("fay"))
        Assert.Equal(42, u.GetUserSubjectById("fay"))
    End Sub

    <Fact> Sub CurriculumLookUps()
        Dim id = NewUser("gil")
        Dim s = NewRow("INSERT INTO subjects3 (subject) VALUES ('Maths')")
        Dim c = NewRow("INSERT INTO Courses (ID_Project, Course) VALUES (5, 'Senior')")
        db.Sql("INSERT INTO AccountSubjects (AccountID, ID_Subject, ID_Course, ID_Project) VALUES (@p0, @p1, @p2, 5)", id, s, c)
        db.Sql("INSERT INTO themes (Theme, Id_project, Id_course, Id_subject) VALUES ('Algebra', 5, @p0, @p1)", c, s)
        ' This theme is in another project, so the unfiltered GetThemes sees two rows while each
        ' filtered call must see only Algebra.
        db.Sql("INSERT INTO themes (Theme, Id_project, Id_course, Id_subject) VALUES ('Verbs', 6, 0, 0)")
        ' Adds two subtopics under topics 8 and 9; filtering by 8 must leave only Sets.
        db.Sql("INSERT INTO SubTopics (SubTopic, TopicId) VALUES ('Sets', 8), ('Atoms', 9)")
        Dim u As New User(db.Cn())
        Assert.Equal("Maths", u.GetUserSubject("gil", c).Rows(0)("subject"))
        Assert.Equal("Senior", u.GetCoursesByProject(5).Rows(0)("Course"))
        Assert.Equal("Maths", u.GetUserSubjectsByProject("gil", 5, c).Rows(0)("subject"))
        Assert.Equal("Maths", u.GetSubjects.Rows(0)("subject"))
        Assert.Equal(2, u.GetThemes.Rows.Count)
        ' Assert.Single fails on zero rows or on several, so each overload must return exactly the
        ' Algebra row.
        For Each t In {u.GetThemes(5), u.GetThemes(5, c), u.GetThemesBySubjectID(c, s), u.GetThemesBySubjectID(5, c, s)}
            Assert.Equal("Algebra", Assert.Single(t.Rows)("Theme"))
        Next
        Assert.Equal(2, u.GetSubTopics.Rows.Count)
        Assert.Equal("Sets", Assert.Single(u.GetSubTopicsByTopicId(8).Rows)("SubTopic"))
    End Sub

    <Fact> Sub SettingsLookUps()
        Dim id = NewUser("hal")
        Dim p = NewRow("INSERT INTO Projects (Name) VALUES ('Delta')")
        db.Sql("INSERT INTO AccountProjects (AccountID, ProjectID) VALUES (@p0, @p1)", id, p)
        db.Sql("INSERT INTO Servers (ProjectID, Name, Url) VALUES (@p0, 'web1', 'http://web1/')", p)
        Dim pg = NewRow("INSERT INTO Pages (Title) VALUES ('Intro')")
        Dim sec = NewRow("INSERT INTO Sections (PageID, SectionContent) VALUES (@p0, 'Hello')", pg)
        Dim cookie As New HttpCookie("Project", p)
        ' Settings reads the project from the "Project" request cookie, so the test builds an
        ' HttpContext that carries that cookie.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(Nothing))
        HttpContext.Current.Request.Cookies.Add(cookie)
        Dim st As New Settings(db.Cn())
        Assert.Equal("web1", st(p).Rows(0)("Name"))
        Assert.Equal("Delta", st.GetListProjects.Rows(0)("Name"))
        Assert.Equal("Delta", st.GetProjectById)
        Assert.Equal("Delta", st.GetProjectById(p, "hal"))
        ' eve has no AccountProjects row for p, so the lookup by project and user name gives
        ' Nothing.
        Assert.Null(st.GetProjectById(p, "eve"))
        Assert.Equal("Intro", st.GetListtoApprove.Rows(0)("Title"))
        Assert.Equal("Hello", st.GetSectionById(pg, sec))
        ' With the cookie gone, the parameterless overload has no project to look up and gives
        ' Nothing.
        HttpContext.Current.Request.Cookies.Remove("Project")
        Assert.Null(st.GetProjectById)
    End Sub

    <Fact> Sub UserProperties()
        Dim id = NewUser("ida")
        Dim p As New Userproperty(db.Cn())
        p.Insert(id, "Theme", "Blue")
        p.Insert(id, "Lang", "ga")
        ' Update replaces the value of an existing key, so Blue becomes Red.
        p.Update(id, "Theme", "Red")
        Assert.Equal("Red", p.GetValue(id, "Theme").Rows(0)("Value"))
        ' RemoveProperty deletes only the named key, so Lang must survive. Remove below deletes
        ' every property of the account.
        p.RemoveProperty(id, "Theme")
        Assert.Null(p.GetValue(id, "Theme"))
        Assert.Equal("ga", p.GetValue(id, "Lang").Rows(0)("Value"))
        p.Remove(id)
        Assert.Null(p.GetValue(id, "Lang"))
    End Sub
End Class

' The stand-in with this library's schema.
Public Class WorkflowDb
    Inherits StandIn
    Sub New()
        ' The schema path is relative to the repository root, which StandIn finds by walking up
        ' until it reaches the "stubs" folder.
        MyBase.New("001_Workflow/sql/Workflow.sql")
    End Sub
End Class
