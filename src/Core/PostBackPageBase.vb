' Base page for ASP.NET client callbacks. The framework calls RaiseCallbackEvent and then
' GetCallbackResult, so the derived class's RaiseCallback result is kept in a field between the
' two calls.
Imports System.Web.UI

Namespace Core

    Public MustInherit Class PostBackPageBase
        Inherits System.Web.UI.Page
        Implements ICallbackEventHandler

        Private m_CallbackResult As String = ""

        Protected MustOverride Function RaiseCallback(ByVal eventArgument As String) As String

        Public Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements System.Web.UI.ICallbackEventHandler.RaiseCallbackEvent
            m_CallbackResult = RaiseCallback(eventArgument)
        End Sub

        Public Function GetCallbackResult() As String Implements System.Web.UI.ICallbackEventHandler.GetCallbackResult
            Return m_CallbackResult
        End Function
    End Class

End Namespace
