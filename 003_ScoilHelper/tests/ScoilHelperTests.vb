Imports System.Data.SqlClient
Imports ScoilHelper.Common.ScoilHelper
Imports ScoilHelper.QuizHelper
Imports Xunit

''' <summary>
''' All tests share one ScoilHelperDb through the class fixture, so each test asserts only on rows
''' it can pick out by its own ids or values.
''' </summary>
Public Class ScoilHelperTests
    Implements IClassFixture(Of ScoilHelperDb)
    Private ReadOnly db As ScoilHelperDb
    ''' <summary>
    ''' Appended to an INSERT, this makes the scalar result of the batch the new row's identity.
    ''' </summary>
    Private Const NewId As String = "; SELECT SCOPE_IDENTITY()"

    Public Sub New(ByVal db As ScoilHelperDb)
        Me.db = db
    End Sub

    Private Function AddJob(ByVal title As String, ByVal description As String, ByVal location As String) As Integer
        Return db.Sql("INSERT INTO dev_jobs (Title, Description, location) VALUES (@p0, @p1, @p2)" & NewId, title, description, location)
    End Function

    <Fact>
    Public Sub Article_InsertListUpdateRead()
        Dim topic As Integer = db.Sql("INSERT INTO dev_topics (Topic) VALUES ('History')" & NewId)
        Dim art As New Article(db.Cn())
        art.Insert("Body 1", 5, topic, "Title 1")
        Dim byTopic As DataTable = art(topic)
        Assert.Equal("Title 1", byTopic.Rows(0)("Title"))
        ' The article id comes from the by-topic table because Insert's result is not used.
        Dim id As Integer = byTopic.Rows(0)("Id_Article")
        art.Update(id, "Body 2", "Title 2", "3")
        Dim row As DataRow = art.GetById(id).Rows(0)
        ' Author keeps the 5 given at insert, so Update must leave it alone. Pages was passed as
        ' the string "3".
        Assert.Equal("Body 2|Title 2|3|5", String.Join("|", row("Body"), row("Title"), row("Pages"), row("Author")))
        ' GetList must carry the topic name of each article in its Expr1 column.
        Assert.Equal("History", art.GetList.Select("Id_Article=" & id)(0)("Expr1"))
    End Sub

    <Fact>
    Public Sub Forums_SevenNewestApprovedPosts()
        For i As Integer = 1 To 8
            ' Adds eight approved posts on consecutive days, so their order by date is known.
            db.Sql("INSERT INTO forums_Posts (Subject, PostAuthor, PostDate, Isapproved) VALUES (@p0, 'ann', @p1, 1)", "Post " & i, New Date(2020, 1, i))
        Next
        ' Adds a newer post that is not approved; it must not appear although it is the latest.
        db.Sql("INSERT INTO forums_Posts (Subject, PostAuthor, PostDate, Isapproved) VALUES ('Hidden', 'bob', @p0, 0)", New Date(2021, 1, 1))
        Dim forums As New Forums(db.Cn())
        Dim posts As DataTable = forums.GetPosts
        ' Only seven of the eight come back, newest first, so Post 1 is the one left out.
        Assert.Equal(7, posts.Rows.Count)
        Assert.Equal("Post 8", posts.Rows(0)("Subject"))
        Assert.Equal("Post 2", posts.Rows(6)("Subject"))
    End Sub

    <Fact>
    Public Sub Links_LinksAndTopicsWithArticleCounts()
        db.Sql("INSERT INTO dev_links (Title, Url) VALUES ('Scoil', 'http://scoil.example')")
        Dim empty As Integer = db.Sql("INSERT INTO dev_topics (Topic) VALUES ('Empty')" & NewId)
        Dim two As Integer = db.Sql("INSERT INTO dev_topics (Topic) VALUES ('Two')" & NewId)
        Dim art As New Article(db.Cn())
        art.Insert("a", 1, two, "A")
        art.Insert("b", 1, two, "B")
        Dim links As New Links(db.Cn())
        Assert.Equal("Scoil", links.GetLinks.Rows(0)("Title"))
        Dim topics As DataTable = links.GetTopics
        ' A topic with no articles must still be listed, with a count of 0.
        Assert.Equal(0, CInt(topics.Select("Id_Topic=" & empty)(0)("NbArticles")))
        Assert.Equal(2, CInt(topics.Select("Id_Topic=" & two)(0)("NbArticles")))
    End Sub

    <Fact>
    Public Sub Mail_AddAndList()
        Dim mail As New Mail(db.Cn())
        mail.Insert("Ann", "ann@example.com", "Hello")
        Dim row As DataRow = mail.GetList.Select("Name='Ann'")(0)
        Assert.Equal("ann@example.com|Hello", row("Email") & "|" & row("Message"))
    End Sub

    <Fact>
    Public Sub Poll_ActivePollVotesTotalsAndInsert()
        Dim active As Integer = db.Sql("INSERT INTO dev_poll (poll_question, poll_active) VALUES ('Best day?', 1)" & NewId)
        Dim old As Integer = db.Sql("INSERT INTO dev_poll (poll_question, poll_active) VALUES ('Old', 0)" & NewId)
        Const Answer As String = "INSERT INTO dev_poll_answers (id_poll, choice, vote) VALUES (@p0, @p1, @p2)" & NewId
        Dim sat As Integer = db.Sql(Answer, active, "Sat", 0)
        Dim sun As Integer = db.Sql(Answer, active, "Sun", 0)
        ' The inactive poll's four votes must not count in any total below.
        db.Sql(Answer, old, "Never", 4)
        Dim poll As New Poll(db.Cn())
        ' Voting once for Sat raises its count from 0 to 1.
        poll.Vote(sat)
        Assert.Equal(2, CInt(poll.Survey(sun, "Sun", 9, 2)))
        ' The total is 3, that is 1 for Sat plus 2 for Sun, with the old poll's 4 left out.
        Assert.Equal(3, poll.GetTotalVotes())
        Dim answers As DataTable = poll.GetPoll.Tables(0)
        Assert.Equal("Best day?|Sat|Sun", String.Join("|", answers.Rows(0)("poll_question"), answers.Rows(0)("choice"), answers.Rows(1)("choice")))
        ' GetTotalByChoice returns an open reader, so the test uses its own connection and closes
        ' it only after reading.
        Dim cn As SqlConnection = db.Cn()
        Dim dr As SqlDataReader = New Poll(cn).GetTotalByChoice
        Dim totals As String = ""
        While dr.Read
            totals &= dr("choice") & "=" & dr("vote") & " "
        End While
        cn.Close()
        Assert.Equal("Sat=1 Sun=2 ", totals)
        poll.Insert("Poll body", 77)
        Assert.Equal("Poll body", db.Sql("SELECT poll_question FROM dev_poll WHERE Author = 77"))
        ' The poll insert must write to dev_poll and nothing to dev_articles.
        Assert.Null(db.Sql("SELECT Body FROM dev_articles WHERE Author = 77"))
        Call New Mail(db.Cn()).Insert("Poll", "poll@example.com", "via mail")
        Dim polls As DataTable = poll.GetList
        Assert.Single(polls.Select("poll_question='Best day?'"))
        ' A mail row was just added; the poll list must hold polls only, with one 'Best day?' row
        ' and no Email column.
        Assert.False(polls.Columns.Contains("Email"))
        ' With no active poll left, totals drop to 0 and the reader becomes Nothing, while GetList
        ' still returns a table.
        db.Sql("UPDATE dev_poll SET poll_active = 0")
        Assert.Equal(0, poll.GetTotalVotes())
        Assert.Null(poll.GetTotalByChoice)
        Assert.NotNull(poll.GetList)
    End Sub

    <Fact>
    Public Sub JobsAndBooks_SearchByIdListUpdate()
        Dim job As Integer = AddJob("Cook", "kitchen porter wanted", "Cork")
        Dim book As Integer = db.Sql("INSERT INTO dev_books (Title, Description) VALUES ('Dubliners', 'stories')" & NewId)
        Dim jobs As New Jobs(db.Cn())
        ' jobs("porter") calls the default search property with no location filter.
        Assert.Equal(job, CInt(jobs("porter").Rows(0)("IdJob")))
        jobs.Update(job, "kitchen chef wanted", "Chef")
        Assert.Equal("Chef", jobs.GetJobById(job).Rows(0)("Title"))
        Assert.Single(jobs.GetJobsList.Tables(0).Select("IdJob=" & job))
        Dim books As New Books(db.Cn())
        Assert.Equal(book, CInt(Assert.Single(books("stories").Rows)("Id_Book")))
        ' Adding the location "Cork" filters out the book, so no row is left and the result is
        ' Nothing.
        Assert.Null(books("stories", "Cork"))
        books.Update(book, "stories", "Ulysses")
        Assert.Equal("Ulysses", books.GetBookById(book).Rows(0)("Title"))
        ' Updating a book must not touch the job updated earlier.
        Assert.Equal("Chef", jobs.GetJobById(job).Rows(0)("Title"))
        Assert.Single(books.GetBookssList.Tables(0).Select("Id_Book=" & book))
    End Sub

    <Fact>
    Public Sub Jobs_EveryWordRequiredAndLocationFilter()
        Dim galway As Integer = AddJob("A", "maths teacher needed", "Galway")
        AddJob("B", "teacher of maths", "Sligo")
        AddJob("C", "maths tutor", "Galway")
        Dim jobs As New Jobs(db.Cn())
        ' Every word must appear in Description, so A and B match and C, without "teacher", does
        ' not.
        Assert.Equal(2, jobs("teacher maths").Rows.Count)
        Dim inGalway As DataTable = jobs("teacher maths", "Galway")
        Assert.Equal(1, inGalway.Rows.Count)
        Assert.Equal(galway, CInt(inGalway.Rows(0)("IdJob")))
    End Sub

    <Fact>
    Public Sub Jobs_NoMatchIsNothing()
        Dim jobs As New Jobs(db.Cn())
        ' No match gives Nothing, not an empty table.
        Assert.Null(jobs("astronaut"))
    End Sub

    <Fact>
    Public Sub Quiz_AddReadAndDelete()
        Dim cn As SqlConnection = db.Cn()
        Dim quiz As New Quiz(cn)
        Dim id As Integer = quiz.InsertQuiz("Rivers", "Irish rivers", 2, 3, 0)
        Assert.Equal("Rivers", quiz(id).Rows(0)("Title"))
        quiz.SaveQuestion(id, 1, "Longest river?", "The Shannon")
        quiz.SaveAnswer(id, 1, 2, "Liffey", 0)
        quiz.SaveAnswer(id, 1, 1, "Shannon", 1)
        quiz.SaveScore(id, 1, 100, "All right")
        Assert.Equal(1, quiz.GetQuizNbQuestions(id))
        Assert.Equal("The Shannon", quiz.GetQuestionById(id, 1).Rows(0)("CommentAnswer"))
        Dim answers As DataTable = quiz.GetAnswers(id, 1)
        Assert.Equal("Shannon|Liffey", answers.Rows(0)("Answer") & "|" & answers.Rows(1)("Answer"))
        Assert.Equal(100, CInt(quiz.GetScores(id).Rows(0)("Score")))
        Assert.Single(quiz.GetList.Select("IdQuiz=" & id))
        ' Adds two archive rows under different sessions, for this quiz and for id + 1, so the
        ' lookup by session 4242 must pick this quiz only.
        db.Sql("INSERT INTO dev_archives (sessionId, IdQuiz, IdQuestion, IdAnswer) VALUES (4242, @p0, 1, 1), (4243, @p1, 1, 1)", id, id + 1)
        Assert.Equal(id, CInt(quiz.GetQuiz(4242).Rows(0)("IdQuiz")))
        Assert.Equal(id, CInt(Assert.Single(quiz.GetQuestions(id).Rows)("IdQuiz")))
        quiz.Delete(id)
        ' After Delete, the default property gives an empty table, while the reads below give
        ' Nothing.
        Assert.Equal(0, quiz(id).Rows.Count)
        Assert.Null(quiz.GetQuestionById(id, 1))
        Assert.Null(quiz.GetAnswers(id, 1))
        Assert.Null(quiz.GetScores(id))
    End Sub
End Class

' The stand-in with this library's schema.
Public Class ScoilHelperDb
    Inherits StandIn
    Sub New()
        ' The path is taken from the repository root that StandIn finds.
        MyBase.New("003_ScoilHelper/sql/ScoilHelper.sql")
    End Sub
End Class
