Namespace Security
    ''' <summary>The user lacks the right for the operation.</summary>
    Public Class AccessDeniedException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
