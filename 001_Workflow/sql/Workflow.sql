-- Schema of 001_Workflow: the tables and stored procedures its classes call.
CREATE TABLE Accounts (AccountID int IDENTITY(1,1) PRIMARY KEY, UserName nvarchar(50) NOT NULL, Password nvarchar(100) NOT NULL, Email nvarchar(100), CreationDate datetime, ModifiedDate datetime)
CREATE TABLE AccountProperties (AccountID int NOT NULL, Property nvarchar(50) NOT NULL, Value nvarchar(255), CreationDate datetime, ModifiedDate datetime)
CREATE TABLE Projects (ProjectID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(100) NOT NULL)
CREATE TABLE AccountProjects (AccountID int NOT NULL, ProjectID int NOT NULL)
CREATE TABLE Servers (ServerID int IDENTITY(1,1) PRIMARY KEY, ProjectID int NOT NULL, Name nvarchar(100), Url nvarchar(255))
CREATE TABLE Courses (ID_Course int IDENTITY(1,1) PRIMARY KEY, ID_Project int NOT NULL, Course nvarchar(100))
CREATE TABLE subjects3 (ID_Subject int IDENTITY(1,1) PRIMARY KEY, subject nvarchar(100))
CREATE TABLE AccountSubjects (AccountID int NOT NULL, ID_Subject int NOT NULL, ID_Course int NOT NULL, ID_Project int NOT NULL)
CREATE TABLE themes (Id_Theme int IDENTITY(1,1) PRIMARY KEY, Theme nvarchar(100), Id_project int, Id_course int, Id_subject int)
CREATE TABLE SubTopics (SubTopicId int IDENTITY(1,1) PRIMARY KEY, SubTopic nvarchar(100), TopicId int)
CREATE TABLE Pages (PageID int IDENTITY(1,1) PRIMARY KEY, Title nvarchar(100), Approved bit NOT NULL DEFAULT (0))
CREATE TABLE Sections (SectionID int IDENTITY(1,1) PRIMARY KEY, PageID int NOT NULL, SectionContent ntext)
GO
CREATE PROCEDURE Account_Insert @UserName nvarchar(50), @Email nvarchar(100), @ModifiedDate datetime, @CreationDate datetime, @Password nvarchar(100) AS
INSERT INTO Accounts (UserName, Password, Email, CreationDate, ModifiedDate) VALUES (@UserName, @Password, @Email, @CreationDate, @ModifiedDate)
GO
CREATE PROCEDURE Account_Update @UserName nvarchar(50), @Email nvarchar(100), @ModifiedDate datetime, @AccountID int AS
UPDATE Accounts SET UserName = @UserName, Email = @Email, ModifiedDate = @ModifiedDate WHERE AccountID = @AccountID
GO
CREATE PROCEDURE Account_Remove @Accountid int AS
DELETE FROM Accounts WHERE AccountID = @Accountid
GO
CREATE PROCEDURE Account_GetAccounts AS
SELECT AccountID, UserName, Email, CreationDate, ModifiedDate FROM Accounts ORDER BY UserName
GO
CREATE PROCEDURE Account_GetAccountForID @Accountid int AS
SELECT AccountID, UserName, Email, CreationDate, ModifiedDate FROM Accounts WHERE AccountID = @Accountid
GO
CREATE PROCEDURE Account_Exist @Accountid int AS
SELECT AccountID FROM Accounts WHERE AccountID = @Accountid
GO
CREATE PROCEDURE Account_Authenticated @Username nvarchar(50), @ProjectId int = NULL AS
SELECT a.AccountID, a.Password FROM Accounts a
WHERE a.UserName = @Username AND (@ProjectId IS NULL OR a.AccountID IN (SELECT AccountID FROM AccountProjects WHERE ProjectID = @ProjectId))
GO
CREATE PROCEDURE Account_GetAccountID @Username nvarchar(50) AS
SELECT AccountID FROM Accounts WHERE UserName = @Username
GO
CREATE PROCEDURE Account_GetSubjectById @Username nvarchar(50) AS
SELECT TOP 1 s.ID_Subject FROM AccountSubjects s JOIN Accounts a ON a.AccountID = s.AccountID WHERE a.UserName = @Username
GO
CREATE PROCEDURE Account_GetSubject @Username nvarchar(50), @Course int AS
SELECT j.ID_Subject, j.subject FROM AccountSubjects s JOIN Accounts a ON a.AccountID = s.AccountID JOIN subjects3 j ON j.ID_Subject = s.ID_Subject
WHERE a.UserName = @Username AND s.ID_Course = @Course ORDER BY j.subject
GO
CREATE PROCEDURE Account_GetCoursesByProject @ProjectId int AS
SELECT ID_Course, Course FROM Courses WHERE ID_Project = @ProjectId ORDER BY Course
GO
CREATE PROCEDURE Account_GetSubjectByProject @Username nvarchar(50), @UserProject int, @Course int AS
SELECT j.ID_Subject, j.subject FROM AccountSubjects s JOIN Accounts a ON a.AccountID = s.AccountID JOIN subjects3 j ON j.ID_Subject = s.ID_Subject
WHERE a.UserName = @Username AND s.ID_Project = @UserProject AND s.ID_Course = @Course ORDER BY j.subject
GO
CREATE PROCEDURE Account_GetProjects AS
SELECT ProjectID, Name FROM Projects ORDER BY Name
GO
CREATE PROCEDURE Settings_GetListServers @ProjectId int AS
SELECT ServerID, Name, Url FROM Servers WHERE ProjectID = @ProjectId ORDER BY Name
GO
CREATE PROCEDURE Settings_GetProjectById @ProjectID int = NULL, @Username nvarchar(50) = NULL AS
SELECT p.ProjectID, p.Name, p.Name AS Project FROM Projects p
WHERE p.ProjectID = @ProjectID AND (@Username IS NULL OR p.ProjectID IN
(SELECT ap.ProjectID FROM AccountProjects ap JOIN Accounts a ON a.AccountID = ap.AccountID WHERE a.UserName = @Username))
GO
CREATE PROCEDURE Pages_GetListtoApprove AS
SELECT PageID, Title FROM Pages WHERE Approved = 0 ORDER BY Title
GO
CREATE PROCEDURE Pages_GetSection @SectionID int, @PageID int AS
SELECT SectionContent FROM Sections WHERE SectionID = @SectionID AND PageID = @PageID
GO
CREATE PROCEDURE AccountProperty_Insert @AccountID int, @Property nvarchar(50), @Value nvarchar(255), @ModifiedDate datetime, @CreationDate datetime AS
INSERT INTO AccountProperties (AccountID, Property, Value, CreationDate, ModifiedDate) VALUES (@AccountID, @Property, @Value, @CreationDate, @ModifiedDate)
GO
CREATE PROCEDURE AccountProperty_Update @AccountID int, @Property nvarchar(50), @Value nvarchar(255), @ModifiedDate datetime AS
UPDATE AccountProperties SET Value = @Value, ModifiedDate = @ModifiedDate WHERE AccountID = @AccountID AND Property = @Property
GO
CREATE PROCEDURE AccountProperty_Remove @AccountID int AS
DELETE FROM AccountProperties WHERE AccountID = @AccountID
GO
CREATE PROCEDURE AccountProperty_RemoveProperty @AccountID int, @Property nvarchar(50) AS
DELETE FROM AccountProperties WHERE AccountID = @AccountID AND Property = @Property
GO
CREATE PROCEDURE AccountProperty_GetValue @AccountID int, @Property nvarchar(50) AS
SELECT Value FROM AccountProperties WHERE AccountID = @AccountID AND Property = @Property
GO
