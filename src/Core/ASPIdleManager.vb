Imports EnterpriseClient.Core
Imports EnterpriseCommon.Util

Namespace Core

    Public Class ASPIdleManager
        Implements IIdleManager

        Private Const IdleKey As String = "ASPIdleManager.Idle"

        ''' <summary>
        ''' The handlers of this shared event are kept in the session, so one SignalIdleState call
        ''' reaches every manager constructed in the current session, and they end with it.
        ''' </summary>
        Private Shared Custom Event s_GlobalIdle As EventHandler
            AddHandler(ByVal value As EventHandler)
                SessionWrapper.Item(IdleKey) = [Delegate].Combine(CType(SessionWrapper.Item(IdleKey), EventHandler), value)
            End AddHandler
            RemoveHandler(ByVal value As EventHandler)
                SessionWrapper.Item(IdleKey) = [Delegate].Remove(CType(SessionWrapper.Item(IdleKey), EventHandler), value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
                Dim handlers As EventHandler = CType(SessionWrapper.Item(IdleKey), EventHandler)
                If handlers IsNot Nothing Then handlers(sender, e)
            End RaiseEvent
        End Event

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
