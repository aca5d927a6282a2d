' STAND-IN for the real sign-in service, which is not rebuilt here: a membership provider whose
' users and passwords come from its own configuration attributes in Web.config, for example
' users="admin:admin;clerk:clerk". It validates a user (names match exactly, as Employees does) and
' names the signed-in user; nothing else.
Imports System.Collections.Specialized
Imports System.Web.Security

Namespace Stubs
    Public Class ConfigMembershipProvider
        Inherits MembershipProvider

        Private m_Users As New Dictionary(Of String, String)()

        Public Overrides Sub Initialize(ByVal name As String, ByVal config As NameValueCollection)
            For Each pair As String In config("users").Split(";"c)
                Dim parts() As String = pair.Split(":"c)
                m_Users(parts(0).Trim()) = parts(1).Trim()
            Next
            config.Remove("users")
            MyBase.Initialize(name, config)
        End Sub

        Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean
            Return username IsNot Nothing AndAlso m_Users.ContainsKey(username) AndAlso m_Users(username) = password
        End Function

        Public Overrides Function GetUser(ByVal username As String, ByVal userIsOnline As Boolean) As MembershipUser
            If username Is Nothing OrElse Not m_Users.ContainsKey(username) Then
                Return Nothing
            End If
            Return New MembershipUser(Name, username, username, Nothing, Nothing, Nothing, True, False, Date.MinValue, Date.MinValue, Date.MinValue, Date.MinValue, Date.MinValue)
        End Function

        Public Overrides Property ApplicationName As String = "/"

        Public Overrides ReadOnly Property EnablePasswordRetrieval As Boolean = False
        Public Overrides ReadOnly Property EnablePasswordReset As Boolean = False
        Public Overrides ReadOnly Property RequiresQuestionAndAnswer As Boolean = False
        Public Overrides ReadOnly Property MaxInvalidPasswordAttempts As Integer = 0
        Public Overrides ReadOnly Property PasswordAttemptWindow As Integer = 0
        Public Overrides ReadOnly Property RequiresUniqueEmail As Boolean = False
        Public Overrides ReadOnly Property PasswordFormat As MembershipPasswordFormat = MembershipPasswordFormat.Clear
        Public Overrides ReadOnly Property MinRequiredPasswordLength As Integer = 0
        Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters As Integer = 0
        Public Overrides ReadOnly Property PasswordStrengthRegularExpression As String = ""

        Public Overrides Function GetUser(ByVal providerUserKey As Object, ByVal userIsOnline As Boolean) As MembershipUser
            Throw New NotSupportedException()
        End Function
        Public Overrides Function CreateUser(ByVal username As String, ByVal password As String, ByVal email As String, ByVal passwordQuestion As String, ByVal passwordAnswer As String, ByVal isApproved As Boolean, ByVal providerUserKey As Object, ByRef status As MembershipCreateStatus) As MembershipUser
            Throw New NotSupportedException()
        End Function
        Public Overrides Function ChangePasswordQuestionAndAnswer(ByVal username As String, ByVal password As String, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String) As Boolean
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetPassword(ByVal username As String, ByVal answer As String) As String
            Throw New NotSupportedException()
        End Function
        Public Overrides Function ChangePassword(ByVal username As String, ByVal oldPassword As String, ByVal newPassword As String) As Boolean
            Throw New NotSupportedException()
        End Function
        Public Overrides Function ResetPassword(ByVal username As String, ByVal answer As String) As String
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub UpdateUser(ByVal user As MembershipUser)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Function UnlockUser(ByVal userName As String) As Boolean
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetUserNameByEmail(ByVal email As String) As String
            Throw New NotSupportedException()
        End Function
        Public Overrides Function DeleteUser(ByVal username As String, ByVal deleteAllRelatedData As Boolean) As Boolean
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetAllUsers(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
            Throw New NotSupportedException()
        End Function
        Public Overrides Function GetNumberOfUsersOnline() As Integer
            Throw New NotSupportedException()
        End Function
        Public Overrides Function FindUsersByName(ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
            Throw New NotSupportedException()
        End Function
        Public Overrides Function FindUsersByEmail(ByVal emailToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
