' Builds JavaScript source text from .NET values. JsHelper.ToJs turns null, Boolean, string, Char
' and numeric values into JavaScript literals. It escapes strings so they can sit inside a script
' block. ToJsObject joins name/value pairs into an object literal. JsCallBuilder collects
' arguments, converts each one with ToJs as it is added, and formats them into a call statement or
' a wrapping anonymous function.
Imports System.Text
Imports EnterpriseCommon
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util

Namespace Core
    
    ''' <summary>
    ''' JS script builder
    ''' </summary>
    Public Class JsCallBuilder

        Private m_FuncName As String = ""
        Private m_Args As New List(Of String)
        Private m_Result As String = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal funcName As String)
            m_FuncName = funcName
        End Sub

        Public Property FuncName() As String
            Get
                Return m_FuncName
            End Get
            Set(ByVal value As String)
                m_FuncName = value
                m_Result = Nothing
            End Set
        End Property

        ''' <summary>
        ''' The argument is converted at once, so later changes to the object do not affect the call
        ''' text.
        ''' </summary>
        Public Sub AddArgument(ByVal arg As Object)
            m_Args.Add(JsHelper.ToJs(arg))
        End Sub

        Public Function GetResult() As String
            If m_Result IsNot Nothing Then
                Return m_Result
            Else
                Diag.Assert(Not StringHelper.Nihil(m_FuncName), "JS function name not specified")
                ' For example, FuncName "show" with the arguments 5 and "a" gives show(5, 'a');.
                ' An empty name is reported through Diag.Assert, not rejected.
                Return String.Format("{0}({1});", m_FuncName, StringHelper.Join(", ", m_Args))
            End If
        End Function

        Public Function GetResultAsFunction() As String
            ' The doubled braces are literal braces in String.Format, which gives, for example,
            ' function() { show(5, 'a'); }.
            Return String.Format("function() {{ {0} }}", GetResult())
        End Function

    End Class

    ''' <summary>
    ''' Javascript utility functions
    ''' </summary>
    Public Class JsHelper

        Private Sub New()
            'empty
        End Sub

        ''' <summary>
        ''' Converts a string to a JavaScript string literal
        ''' </summary>
        ''' <param name="arg">string to convert</param>
        ''' <returns>string which conforms JavaScript escaping rules</returns>
        Private Shared Function StringToJs(ByVal arg As String) As String
            Dim sb As New StringBuilder("'")
            ' For example, It's becomes 'It\'s', and character 1 becomes \x01.
            For i As Integer = 0 To arg.Length - 1
                Select Case AscW(arg(i))
                    Case 9  ' <tab>
                        sb.Append("\t")
                    Case 10 ' \n - newline
                        sb.Append("\n")
                    Case 13 ' \r - carriage return
                        sb.Append("\r")
                    Case 39 ' '
                        sb.Append("\'")
                    Case 92 ' backslash
                        sb.Append("\\")
                    Case 60 ' <, escaped so that "</script>" in the text cannot end the script block
                        sb.Append("\x3c")
                    Case Is < 32 ' unprintable character
                        sb.AppendFormat("\x{0:x2}", AscW(arg(i)))
                    Case Else
                        sb.Append(arg(i))
                End Select
            Next
            sb.Append("'")
            Return sb.ToString()
        End Function

        Public Shared Function ToJs(ByVal arg As Object) As String
            If arg Is Nothing Then
                Return "null"
            ElseIf TypeOf arg Is Boolean Then
                ' Booleans print as lower-case true or false, as JavaScript expects.
                Return Convert.ToString(arg, Globalization.CultureInfo.InvariantCulture).ToLower()
            ElseIf TypeOf arg Is String OrElse TypeOf arg Is Char Then
                ' Tested before IsNumeric, so text such as "1,234" stays a string.
                Return StringToJs(arg.ToString())
            ElseIf IsNumeric(arg) Then
                ' The invariant culture keeps a dot as the decimal separator, so 1.5 never becomes
                ' 1,5.
                Return Convert.ToString(arg, Globalization.CultureInfo.InvariantCulture)
            Else
                Diag.Fail("cannot convert <{0}> of type {1} to JavaScript value", arg.ToString(), arg.GetType())
                ' Any other type yields null after the diagnostic failure.
                Return "null"
            End If
        End Function

        Public Shared Function ToJsObject(ByVal ParamArray args() As Object) As String
            Diag.Assert(args.Length Mod 2 = 0, "odd number of arguments to ToJsObject")
            Dim pairs As New List(Of String)
            Dim name As String
            Dim value As Object
            ' Arguments alternate name and value. Names are written unquoted and unescaped, and a
            ' pair whose value is Nothing is left out. For example, ("a", 1, "b", Nothing, "c",
            ' "x") gives { a: 1, c: 'x' }.
            For i As Integer = 0 To args.Length - 1 Step 2
                Diag.Assert(TypeOf args(i) Is String, "field name must be string")
                name = CStr(args(i))
                value = args(i + 1)
                If value IsNot Nothing Then
                    pairs.Add(name & ": " & ToJs(value))
                End If
            Next
            Return "{ " & StringHelper.Join(", ", pairs) & " }"
        End Function


    End Class

End Namespace
