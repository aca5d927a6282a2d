Imports System.Configuration

Namespace Configuration
    ''' <summary>The host's appSettings.</summary>
    Public Class Config
        ''' <summary>The appSetting of that name, or defaultValue when it is missing.</summary>
        Public Shared Function GetSetting(ByVal name As String, ByVal defaultValue As String) As String
            Dim value As String = ConfigurationManager.AppSettings(name)
            If value Is Nothing Then Return defaultValue
            Return value
        End Function
    End Class

    ''' <summary>Settings read once from appSettings.</summary>
    Public Class ConfigSettings
        ''' <summary>"NoCallbacks" (default false): post back instead of client callbacks.</summary>
        Public Shared ReadOnly NoCallbacks As Boolean = Config.GetSetting("NoCallbacks", "false").Trim().Equals("true", StringComparison.OrdinalIgnoreCase)
        ''' <summary>"PageSize" (default 10): rows per grid page.</summary>
        Public Shared ReadOnly PageSize As Integer = Integer.Parse(Config.GetSetting("PageSize", "10"))
    End Class
End Namespace
