Imports System.Data
Imports System.Data.SqlClient
Imports DAL.SqlHelper
Imports System.Web

Namespace ResKit

Public Class Settings

#Region "internal Fields"
    ''' <summary>
    ''' Every read passes this shared connection to the data helper; nothing in this class opens or
    ''' closes it.
    ''' </summary>
    Dim m_Connection As SqlConnection
    Dim m_ErrorMsg As String

#End Region

#Region "Constructor"

    Sub New(ByVal Connection As SqlConnection)
        m_Connection = Connection
    End Sub

#End Region

#Region "Read Methods"

    ''' <summary>
    ''' Default property, so `settings(projectId)` returns the servers for that project as the first
    ''' table of the stored procedure's result set.
    ''' </summary>
    Default Public ReadOnly Property GetListServers(ByVal ProjectId As Integer)
        Get
            Dim myDS As DataSet
            Dim myPar(1) As SqlParameter

            myPar(0) = New SqlParameter("@ProjectId", ProjectId)

            myDs = ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Settings_GetListServers", myPar)
            Return myDS.Tables(0)

        End Get
    End Property

    Public ReadOnly Property GetListProjects()
        Get
            Dim myDS As DataSet
            myDS = ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Account_GetProjects")
            Return myDS.Tables(0)

        End Get
    End Property

    ''' <summary>
    ''' Takes the project id from the request cookie through GetProjectId and returns the first
    ''' row's Name column, or Nothing when no row matches.
    ''' </summary>
    Public ReadOnly Property GetProjectById() As Object
        Get
            Dim myDR As SqlDataReader
            Dim myResult As Object = Nothing

            Dim myPar(1) As SqlParameter

            myPar(0) = New SqlParameter("@ProjectID", GetProjectId)

            myDR = ExecuteReader(m_Connection, CommandType.StoredProcedure, "Settings_GetProjectById", myPar)

            ' Only the first row is used, and the reader is closed before returning so the
            ' connection is free for the next command.
            If myDR.Read Then
                myResult = myDR("Name")
            End If
            myDR.Close()
            Return myResult
        End Get
    End Property

    ''' <summary>
    ''' Same stored procedure as the cookie-based overload, but it also sends the user name and
    ''' returns the Project column instead of Name.
    ''' </summary>
    Public ReadOnly Property GetProjectById(ByVal ProjectId As Integer, ByVal Username As String) As Object
        Get
            Dim myDR As SqlDataReader
            Dim myResult As Object = Nothing

            Dim myPar(2) As SqlParameter

            myPar(0) = New SqlParameter("@ProjectID", ProjectId)
            myPar(1) = New SqlParameter("@Username", Username)

            myDR = ExecuteReader(m_Connection, CommandType.StoredProcedure, "Settings_GetProjectById", myPar)

            If myDR.Read Then
                myResult = myDR("Project")
            End If
            myDR.Close()
            Return myResult
        End Get
    End Property

    ''' <summary>
    ''' Needs a live HttpContext; for example, a "Project" cookie holding "12" yields 12, and a
    ''' missing cookie yields Nothing.
    ''' </summary>
    Public ReadOnly Property GetProjectId() As Object
        Get
            Dim myCookie As HttpCookie
            myCookie = HttpContext.Current.Request.Cookies("Project")

            If Not myCookie Is Nothing Then
                GetProjectId = CInt(myCookie.Value)
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public ReadOnly Property GetListtoApprove()
        Get
            Dim myDS As DataSet
            myDS = ExecuteDataset(m_Connection, CommandType.StoredProcedure, "Pages_GetListtoApprove")
            Return myDS.Tables(0)

        End Get
    End Property

    ''' <summary>
    ''' The parameters are matched by name, so their order in the array does not have to follow the
    ''' argument order.
    ''' </summary>
    Public ReadOnly Property GetSectionById(ByVal PageID As Integer, ByVal SectionID As Integer) As Object
        Get
            Dim myDR As SqlDataReader
            Dim myResult As Object = Nothing

            Dim myPar(2) As SqlParameter

            myPar(0) = New SqlParameter("@SectionID", SectionID)
            myPar(1) = New SqlParameter("@PageID", PageID)

            myDR = ExecuteReader(m_Connection, CommandType.StoredProcedure, "Pages_GetSection", myPar)

            If myDR.Read Then
                ' Returns the raw SectionContent value, which stays Nothing when the page has no
                ' such section.
                myResult = myDR("SectionContent")
            End If
            myDR.Close()
            Return myResult
        End Get
    End Property


#End Region


End Class

End Namespace
