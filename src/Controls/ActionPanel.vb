Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Controls

    ''' <summary>
    ''' A row of buttons, one per name in Actions (a ';' list), each with the name as its ID and
    ''' the name without its leading underscores, translated, as its text. __Edit enters edit mode,
    ''' __Save accepts and __Cancel rejects the form's data source; any other name runs the data
    ''' source command "action:&lt;name&gt;".
    ''' </summary>
    <ToolboxData("<{0}:ActionPanel runat=""server""/>")> _
    Public Class ActionPanel
        Inherits CompositeControl

        Private m_DataSourceID As String
        Private m_Actions As String = ""

        ''' <summary>
        ''' The DBDataSource the buttons act on; without an ID the page's first one.
        ''' </summary>
        Public Property DataSourceID() As String
            Get
                Return m_DataSourceID
            End Get
            Set(ByVal Value As String)
                m_DataSourceID = Value
            End Set
        End Property

        Public Property Actions() As String
            Get
                Return m_Actions
            End Get
            Set(ByVal Value As String)
                m_Actions = Value
            End Set
        End Property

        Private ReadOnly Property DataSource() As Core.DBDataSource
            Get
                Return DirectCast(Page, Core.PageBase).GetDataSource(m_DataSourceID)
            End Get
        End Property

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            For Each item As String In m_Actions.Split(";"c)
                Dim name As String = item.Trim()
                If name = "" Then
                    Continue For
                End If
                Dim b As New Button
                b.ID = name
                b.CommandName = name
                b.Text = name.TrimStart("_"c)
                If TypeOf Page Is Core.PageBase Then
                    b.Text = DirectCast(Page, Core.PageBase).Translator.Translate(b.Text, DesignMode)
                End If
                AddHandler b.Command, AddressOf Button_Command
                Controls.Add(b)
            Next
        End Sub

        ''' <summary>
        ''' The button of the action, or Nothing when the panel has none of that name.
        ''' </summary>
        Public Function GetActionButton(ByVal name As String) As Control
            EnsureChildControls()
            For Each c As Control In Controls
                If c.ID = name Then
                    Return c
                End If
            Next
            Return Nothing
        End Function

        Public Sub HideButton(ByVal name As String)
            Dim b As Control = GetActionButton(name)
            If b IsNot Nothing Then
                b.Visible = False
            End If
        End Sub

        Private Sub Button_Command(ByVal sender As Object, ByVal e As CommandEventArgs)
            Select Case e.CommandName
                Case "__Edit"
                    DirectCast(Page, Core.PageBase).Edit()
                Case "__Save"
                    DataSource.Accept()
                Case "__Cancel"
                    DataSource.Reject()
                Case Else
                    DataSource.HandleCommand(Me, New CommandEventArgs("action:" & e.CommandName, Nothing))
            End Select
        End Sub

        ''' <summary>
        ''' A button that a callback link gave an onclick script answers by that callback alone:
        ''' the script ends with "return false" so the button does not also post the form.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            For Each c As Control In Controls
                Dim b As Button = TryCast(c, Button)
                If b IsNot Nothing AndAlso b.Attributes("onclick") IsNot Nothing Then
                    b.Attributes("onclick") &= "; return false;"
                End If
            Next
            MyBase.Render(writer)
        End Sub
    End Class
End Namespace
