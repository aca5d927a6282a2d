Namespace Validation
    ''' <summary>A value given to a view does not satisfy its column (an empty NOT NULL column).</summary>
    Public Class ValidationException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
