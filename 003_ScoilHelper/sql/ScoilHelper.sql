-- Schema of 003_ScoilHelper: tables and procedures its classes call.
CREATE SCHEMA ixvadex_admin
GO
CREATE TABLE ixvadex_admin.dev_topics (
    Id_Topic int IDENTITY(1,1) PRIMARY KEY,
    Topic nvarchar(100) NOT NULL
)
GO
CREATE TABLE ixvadex_admin.dev_articles (
    Id_Article int IDENTITY(1,1) PRIMARY KEY,
    Id_Topic int NULL,
    Title nvarchar(200) NULL,
    Body ntext NULL,
    Pages nvarchar(50) NULL,
    Author int NULL,
    Created datetime NOT NULL DEFAULT (GETDATE())
)
GO
CREATE TABLE ixvadex_admin.forums_Posts (
    PostId int IDENTITY(1,1) PRIMARY KEY,
    Subject nvarchar(200) NULL,
    PostAuthor nvarchar(100) NULL,
    PostDate datetime NOT NULL DEFAULT (GETDATE()),
    Isapproved bit NOT NULL DEFAULT (0)
)
GO
CREATE TABLE ixvadex_admin.dev_links (
    Id_Link int IDENTITY(1,1) PRIMARY KEY,
    Title nvarchar(200) NULL,
    Url nvarchar(255) NULL
)
GO
CREATE TABLE ixvadex_admin.dev_mail (
    Id_Mail int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(100) NULL,
    Email nvarchar(100) NULL,
    Message ntext NULL,
    Created datetime NOT NULL DEFAULT (GETDATE())
)
GO
CREATE TABLE ixvadex_admin.dev_poll (
    id_poll int IDENTITY(1,1) PRIMARY KEY,
    poll_question nvarchar(255) NULL,
    poll_active bit NOT NULL DEFAULT (0),
    Author int NULL
)
GO
CREATE TABLE ixvadex_admin.dev_poll_answers (
    id_choice int IDENTITY(1,1) PRIMARY KEY,
    id_poll int NOT NULL,
    choice nvarchar(255) NULL,
    vote int NOT NULL DEFAULT (0)
)
GO
CREATE TABLE ixvadex_admin.dev_jobs (
    IdJob int IDENTITY(1,1) PRIMARY KEY,
    Title nvarchar(200) NULL,
    Description ntext NULL,
    location nvarchar(100) NULL,
    Created datetime NOT NULL DEFAULT (GETDATE())
)
GO
CREATE TABLE ixvadex_admin.dev_books (
    Id_Book int IDENTITY(1,1) PRIMARY KEY,
    Title nvarchar(200) NULL,
    Description ntext NULL,
    location nvarchar(100) NULL,
    created datetime NOT NULL DEFAULT (GETDATE())
)
GO
CREATE TABLE ixvadex_admin.dev_archives (
    Id_Archive int IDENTITY(1,1) PRIMARY KEY,
    sessionId int NOT NULL,
    IdQuiz int NULL,
    IdQuestion int NULL,
    IdAnswer int NULL,
    Created datetime NOT NULL DEFAULT (GETDATE())
)
GO
CREATE TABLE ixvadex_admin.Quiz (
    IdQuiz int IDENTITY(1,1) PRIMARY KEY,
    Title nvarchar(200) NULL,
    Description nvarchar(1000) NULL,
    ClassLevel int NULL,
    Subject int NULL,
    Topic int NULL,
    Created datetime NOT NULL DEFAULT (GETDATE())
)
GO
CREATE TABLE ixvadex_admin.Quiz_questions (
    IdQuiz int NOT NULL,
    IdQuestion int NOT NULL,
    Question nvarchar(1000) NULL,
    CommentAnswer nvarchar(1000) NULL
)
GO
CREATE TABLE ixvadex_admin.Quiz_answers (
    IdQuiz int NOT NULL,
    IdQuestion int NOT NULL,
    IdAnswer int NOT NULL,
    Answer nvarchar(1000) NULL,
    CorrectAnswer int NOT NULL DEFAULT (0)
)
GO
CREATE TABLE ixvadex_admin.Quiz_scores (
    IdQuiz int NOT NULL,
    IdScore int NOT NULL,
    Score int NULL,
    CommentScore nvarchar(1000) NULL
)
GO
CREATE PROCEDURE ixvadex_admin.dev_Articles_GetListByTopic @TopicId int
AS
SELECT * FROM ixvadex_admin.dev_articles WHERE Id_Topic = @TopicId ORDER BY Id_Article
GO
CREATE PROCEDURE ixvadex_admin.dev_Articles_GetById @ArticleID int
AS
SELECT * FROM ixvadex_admin.dev_articles WHERE Id_Article = @ArticleID
GO
CREATE PROCEDURE ixvadex_admin.dev_Articles_Update @Body ntext, @Pages nvarchar(50), @Title nvarchar(200), @ID_Article int
AS
UPDATE ixvadex_admin.dev_articles SET Body = @Body, Pages = @Pages, Title = @Title WHERE Id_Article = @ID_Article
GO
CREATE PROCEDURE ixvadex_admin.dev_article_Insert @Body ntext, @Author int, @Topic int = NULL, @Title nvarchar(200) = NULL
AS
INSERT INTO ixvadex_admin.dev_articles (Id_Topic, Title, Body, Author) VALUES (@Topic, @Title, @Body, @Author)
GO
CREATE PROCEDURE ixvadex_admin.dev_mail_Insert @Name nvarchar(100), @Email nvarchar(100), @Message ntext
AS
INSERT INTO ixvadex_admin.dev_mail (Name, Email, Message) VALUES (@Name, @Email, @Message)
GO
CREATE PROCEDURE ixvadex_admin.dev_poll_Vote @Vote int
AS
UPDATE ixvadex_admin.dev_poll_answers SET vote = vote + 1 WHERE id_choice = @Vote
GO
CREATE PROCEDURE ixvadex_admin.dev_poll_Insert @Body nvarchar(255), @Author int
AS
INSERT INTO ixvadex_admin.dev_poll (poll_question, Author) VALUES (@Body, @Author)
GO
-- Adds @NbVote votes to answer @Vote; @SurveyDone is that answer's new total.
CREATE PROCEDURE ixvadex_admin.dev_survey_Vote @Vote int, @Choice nvarchar(255), @UserId int, @SurveyDone bigint OUTPUT, @NbVote int
AS
BEGIN
    UPDATE ixvadex_admin.dev_poll_answers SET vote = vote + @NbVote WHERE id_choice = @Vote
    SET @SurveyDone = (SELECT vote FROM ixvadex_admin.dev_poll_answers WHERE id_choice = @Vote)
END
GO
CREATE PROCEDURE ixvadex_admin.dev_Jobs_Update @Description ntext, @Title nvarchar(200), @IdJob int
AS
UPDATE ixvadex_admin.dev_jobs SET Description = @Description, Title = @Title WHERE IdJob = @IdJob
GO
CREATE PROCEDURE ixvadex_admin.dev_Books_Update @Description ntext, @Title nvarchar(200), @IdJob int
AS
UPDATE ixvadex_admin.dev_books SET Description = @Description, Title = @Title WHERE Id_Book = @IdJob
GO
CREATE PROCEDURE ixvadex_admin.quiz_delete @IdQuiz int
AS
BEGIN
    DELETE FROM ixvadex_admin.Quiz_answers WHERE IdQuiz = @IdQuiz
    DELETE FROM ixvadex_admin.Quiz_questions WHERE IdQuiz = @IdQuiz
    DELETE FROM ixvadex_admin.Quiz_scores WHERE IdQuiz = @IdQuiz
    DELETE FROM ixvadex_admin.Quiz WHERE IdQuiz = @IdQuiz
END
GO
CREATE PROCEDURE ixvadex_admin.quiz_insert @Title nvarchar(200), @Description nvarchar(1000), @ClassLevel int, @Subject int, @NewId bigint OUTPUT, @Topic int, @QuizId int
AS
BEGIN
    INSERT INTO ixvadex_admin.Quiz (Title, Description, ClassLevel, Subject, Topic) VALUES (@Title, @Description, @ClassLevel, @Subject, @Topic)
    SET @NewId = SCOPE_IDENTITY()
END
GO
CREATE PROCEDURE ixvadex_admin.Quiz_questions_insert @Idquiz int, @Idquestion int, @Question nvarchar(1000), @CommentAnswer nvarchar(1000)
AS
INSERT INTO ixvadex_admin.Quiz_questions (IdQuiz, IdQuestion, Question, CommentAnswer) VALUES (@Idquiz, @Idquestion, @Question, @CommentAnswer)
GO
CREATE PROCEDURE ixvadex_admin.Quiz_answer_insert @Idquiz int, @Idquestion int, @AnswerId int, @Answer nvarchar(1000), @CorrectAnswer int
AS
INSERT INTO ixvadex_admin.Quiz_answers (IdQuiz, IdQuestion, IdAnswer, Answer, CorrectAnswer) VALUES (@Idquiz, @Idquestion, @AnswerId, @Answer, @CorrectAnswer)
GO
CREATE PROCEDURE ixvadex_admin.Quiz_score_insert @Idquiz int, @IdScore int, @Score int, @CommentScore nvarchar(1000)
AS
INSERT INTO ixvadex_admin.Quiz_scores (IdQuiz, IdScore, Score, CommentScore) VALUES (@Idquiz, @IdScore, @Score, @CommentScore)
GO
