Namespace Diagnostics
    ''' <summary>Debug log, method trace and assertions, written to System.Diagnostics.Trace.</summary>
    Public Module Diag
        ''' <summary>Writes a debug line in String.Format style.</summary>
        Public Sub Dbg(ByVal format As String, ByVal ParamArray args() As Object)
            Global.System.Diagnostics.Trace.WriteLine(String.Format(format, args))
        End Sub

        ''' <summary>Writes the calling method's name with the given argument values.</summary>
        Public Sub Trace(ByVal ParamArray args() As Object)
            Dim method As Reflection.MethodBase = New Global.System.Diagnostics.StackFrame(1).GetMethod()
            Dim values As New List(Of String)
            For Each arg As Object In args
                values.Add(Convert.ToString(arg))
            Next
            Global.System.Diagnostics.Trace.WriteLine(String.Format("{0}.{1}({2})", method.DeclaringType.Name, method.Name, String.Join(", ", values)))
        End Sub

        ''' <summary>Throws an InvalidOperationException with the formatted message when condition is false.</summary>
        Public Sub Assert(ByVal condition As Boolean, ByVal format As String, ByVal ParamArray args() As Object)
            If condition Then Return
            Dim message As String = String.Format(format, args)
            Global.System.Diagnostics.Trace.WriteLine("ASSERT: " & message)
            Throw New InvalidOperationException(message)
        End Sub

        ''' <summary>Writes the formatted failure and returns.</summary>
        Public Sub Fail(ByVal format As String, ByVal ParamArray args() As Object)
            Global.System.Diagnostics.Trace.WriteLine("FAIL: " & String.Format(format, args))
        End Sub
    End Module
End Namespace
