Imports System.Web
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util

Namespace Core
    ''' <summary>The signed-in employee of the current ASP.NET session and the filters that follow from it.</summary>
    <Serializable()> _
    Public Class SessionData
        Private m_UserName As String
        Private m_LoggedIn As Boolean
        Private m_SessionFilters As New FilterSet()

        ''' <summary>The session's instance, brought up to date with the request's user: a session whose
        ''' user signs out or changes keeps nothing of the previous user.</summary>
        Public Shared ReadOnly Property ActiveInstance As SessionData
            Get
                Dim data As SessionData = TryCast(SessionWrapper.Item("SessionData"), SessionData)
                If data Is Nothing Then
                    data = New SessionData()
                    SessionWrapper.Item("SessionData") = data
                End If
                Dim user = HttpContext.Current.User
                Dim userName As String = Nothing
                If user IsNot Nothing AndAlso user.Identity.IsAuthenticated Then
                    userName = user.Identity.Name
                End If
                If Not String.Equals(data.m_UserName, userName) Then
                    data.Load(userName)
                End If
                Return data
            End Get
        End Property

        ''' <summary>The request's user is authenticated and is a row of Employees.</summary>
        Public ReadOnly Property LoggedIn As Boolean
            Get
                Return m_LoggedIn
            End Get
        End Property

        ''' <summary>The signed-in employee's login name (Nothing when not logged in).</summary>
        Public ReadOnly Property EmployeeID As String
            Get
                Return If(m_LoggedIn, m_UserName, Nothing)
            End Get
        End Property

        ''' <summary>CompanyID, DivisionID and DepartmentID of the signed-in employee.</summary>
        Public ReadOnly Property SessionFilters As FilterSet
            Get
                Return m_SessionFilters
            End Get
        End Property

        Private Sub Load(ByVal userName As String)
            m_UserName = userName
            m_LoggedIn = False
            m_SessionFilters = New FilterSet()
            If userName Is Nothing Then
                Return
            End If
            Dim employee As DataTable = DB.DataAccessor.Query("SELECT ""CompanyID"", ""DivisionID"", ""DepartmentID"" FROM ""Employees"" WHERE ""EmployeeID"" = @p0", New Object() {userName})
            If employee.Rows.Count > 0 Then
                m_LoggedIn = True
                For Each c As DataColumn In employee.Columns
                    m_SessionFilters(c.ColumnName) = employee.Rows(0)(c)
                Next
            End If
        End Sub
    End Class
End Namespace
