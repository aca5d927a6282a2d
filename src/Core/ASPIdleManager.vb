Imports EnterpriseClient.Core

Namespace Core

    Public Class ASPIdleManager
        Implements IIdleManager

        ''' <summary>
        ''' This event is shared, so one SignalIdleState call reaches every manager constructed in
        ''' the process.
        ''' </summary>
        Private Shared Event s_GlobalIdle As EventHandler

        Public Event Idle As EventHandler Implements IIdleManager.Idle

        Public Sub New()
            AddHandler s_GlobalIdle, AddressOf HandleGlobalIdle
        End Sub

        Private Sub HandleGlobalIdle(ByVal sender As Object, ByVal ev As EventArgs)
            RaiseEvent Idle(Me, ev)
        End Sub

        Public Shared Sub SignalIdleState()
            RaiseEvent s_GlobalIdle(Nothing, EventArgs.Empty)
        End Sub

    End Class

End Namespace
