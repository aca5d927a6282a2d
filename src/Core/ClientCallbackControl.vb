' Gives each control an entry in a CallbackLink collection keyed by the control's ID. GetCallback
' returns the entry whose Target matches that ID, appending a new one when none does, and it marks
' this control as the entry's host in either case. Only the append path calls NotifyDesigner,
' which reports the changed collection to the designer host so the change gets persisted. Outside
' design mode that report does nothing.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI
Imports System.Web.UI.Design
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Util
Imports System.Web.UI.Design.WebControls

Namespace Core
  ''' <summary>
  ''' Extender that gives every control a Callback property in the designer, kept as CallbackLink
  ''' entries persisted as inner markup, directly under the control as the parser reads them.
  ''' </summary>
  <ToolboxData("<{0}:ClientCallbackControl runat=""server""/>"), _
   ParseChildren(True, "Callbacks"), _
   ProvideProperty("Callback", GetType(System.Web.UI.Control))> _
   Public Class ClientCallbackControl : Inherits System.Web.UI.WebControls.Label : Implements IExtenderProvider

    Private _callbackLinkCollection As CallbackLinkCollection = New CallbackLinkCollection

    <PersistenceModeAttribute(PersistenceMode.InnerDefaultProperty), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
    Browsable(False)> _
    Public ReadOnly Property Callbacks() As CallbackLinkCollection
      Get
        Return _callbackLinkCollection
      End Get
    End Property

    Public Sub NotifyDesigner()
      If Me.DesignMode Then
        ' The site's container is assumed to be an IDesignerHost and this control's designer a
        ' LabelDesigner. The same collection is passed as both old and new value, since it is
        ' changed in place.
        Dim designerHost As IDesignerHost = CType(Me.Site.Container, IDesignerHost)
        Dim controlDesigner As LabelDesigner = CType(designerHost.GetDesigner(Me), LabelDesigner)
        Dim propDescriptor As PropertyDescriptor = TypeDescriptor.GetProperties(Me)("Callbacks")
        Dim args As New ComponentChangedEventArgs(Me, propDescriptor, _
             Me._callbackLinkCollection, Me._callbackLinkCollection)
        controlDesigner.OnComponentChanged(Me, args)
      End If
    End Sub

    Public Function GetCallback(ByVal ctrl As System.Web.UI.Control) As CallbackLink
      For Each temp As CallbackLink In _callbackLinkCollection
        ' Entries match by ID alone, so controls sharing an ID share one entry. The host is set
        ' again on every lookup, which also covers entries that were created without it.
        If temp.Target = ctrl.ID Then
          temp.HostingControl = Me
          Return temp
        End If
      Next
      Dim callbackLink As New CallbackLink
      callbackLink.HostingControl = Me
      callbackLink.Target = ctrl.ID
      Me._callbackLinkCollection.Add(callbackLink)
      Me.NotifyDesigner()
      Return callbackLink
    End Function

    Public Function CanExtend(ByVal extendee As Object) As Boolean Implements System.ComponentModel.IExtenderProvider.CanExtend
      ' Any web control can be extended.
      Return TypeOf extendee Is System.Web.UI.Control
    End Function
  End Class
End Namespace
