Namespace Core
    Public Enum ErrorKind
        ''' <summary>An error of the application, kept for the error page rather than alerted.</summary>
        Application
        ''' <summary>An error shown to the user on the page.</summary>
        User
    End Enum

    ''' <summary>An error reported to the user interface.</summary>
    Public Class ErrorBase
        Public Sub New(ByVal kind As ErrorKind, ByVal message As String)
            Me.Kind = kind
            Me.Message = message
        End Sub

        Public ReadOnly Property Kind As ErrorKind
        ''' <summary>The page (path and query) where the error happened.</summary>
        Public Property ErrorModule As String
        Public ReadOnly Property Message As String
    End Class

    ''' <summary>A database function (action) failed; the message is the database's.</summary>
    Public Class StoredProcedureException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A write broke a primary key.</summary>
    Public Class DuplicateKeyException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
