Namespace Core
    ''' <summary>The user-facing text of an exception or a message.</summary>
    Public Class ClientError
        ''' <summary>The text of the innermost exception.</summary>
        Public Sub New(ByVal ex As Exception)
            Do While ex.InnerException IsNot Nothing
                ex = ex.InnerException
            Loop
            Message = ex.Message
        End Sub

        Public Sub New(ByVal message As String)
            Me.Message = message
        End Sub

        Public ReadOnly Property Message As String
    End Class
End Namespace
