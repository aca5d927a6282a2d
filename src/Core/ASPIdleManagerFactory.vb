Imports System.Web.UI
Imports EnterpriseClient.Core

Namespace Core

    ''' <summary>
    ''' Each call returns a new manager, and each one subscribes itself to its session's idle signal.
    ''' </summary>
    Public Class ASPIdleManagerFactory
        Implements IIdleManagerFactory
        Public Function CreateIdleManager() As IIdleManager Implements IIdleManagerFactory.CreateIdleManager
            Return New ASPIdleManager
        End Function

    End Class

End Namespace
