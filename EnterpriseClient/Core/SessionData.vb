Imports System.Web
Imports EnterpriseCommon.Core
Imports Npgsql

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
                Dim session = HttpContext.Current.Session
                Dim data As SessionData = TryCast(session("SessionData"), SessionData)
                If data Is Nothing Then
                    data = New SessionData()
                    session("SessionData") = data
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
            Using conn As NpgsqlConnection = DB.DataAccessor.OpenConnection(), _
                  cmd As New NpgsqlCommand("SELECT ""CompanyID"", ""DivisionID"", ""DepartmentID"" FROM ""Employees"" WHERE ""EmployeeID"" = @emp", conn)
                cmd.Parameters.AddWithValue("emp", userName)
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    If reader.Read() Then
                        m_LoggedIn = True
                        For i As Integer = 0 To reader.FieldCount - 1
                            m_SessionFilters(reader.GetName(i)) = reader.GetValue(i)
                        Next
                    End If
                End Using
            End Using
        End Sub
    End Class
End Namespace
