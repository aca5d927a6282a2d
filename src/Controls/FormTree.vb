' Builds a TreeView that mirrors the edit-state hierarchy starting at EditFacade.Root, and keeps
' its selection in step with the state the page currently shows. Each node's Value holds its
' state's Index as text. AdjustSelection parses that value to mark the current node, and
' SelectedNodeChanged parses it to look the state up again. On load the tree is rebuilt on a first
' display, then selected under the m_Adjusting guard. A real user selection saves the page and its
' data source, then redirects to the chosen state's Url.
Imports EnterpriseClient.Edit
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseClient.Metadata
Imports EnterpriseCommon.Diagnostics

Namespace Controls
    <ToolboxData("<{0}:FormTree runat=""server""/>")> _
    Public Class FormTree
        Inherits CompositeControl

        Private m_Tree As TreeView
        Private m_PageTranslator As Core.PageTranslator
        ' Mono's TreeView raises SelectedNodeChanged when a node's Selected is set in code, so the
        ' selection made at load is marked and not taken for the user's choice.
        Private m_Adjusting As Boolean

        ''' <summary>
        ''' Uses the page's own translator when the page derives from PageBase. Otherwise it creates
        ''' one on first use, set to PageBase.Language, and reuses it on later calls.
        ''' </summary>
        Private ReadOnly Property Translator() As Core.PageTranslator
            Get
                If TypeOf Page Is Core.PageBase Then
                    Return CType(Page, Core.PageBase).Translator
                End If

                If m_PageTranslator Is Nothing Then
                    m_PageTranslator = New Core.PageTranslator
                    m_PageTranslator.Language = Core.PageBase.Language
                End If

                Return m_PageTranslator
            End Get
        End Property

        Protected Overrides Sub CreateChildControls()
            ' The tree is built only once, because OnLoad also calls this method directly (after
            ' clearing it on a first display).
            If m_Tree Is Nothing Then
                MyBase.CreateChildControls()
                m_Tree = CreateTree(EditFacade.Root)
                Controls.Add(m_Tree)
            End If
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            Dim displayedState As IDataEditState
            Dim ds As Core.DBDataSource

            ' The page must derive from PageBase, or this cast throws.
            ds = (CType(Page, Core.PageBase).GetDataSource(Nothing, Nothing))

            ' With no data source on the page, the root state counts as the one being displayed.
            If ds Is Nothing Then
                displayedState = EditFacade.Root
            Else
                displayedState = ds.State
            End If

            ' Controls built before the data source read its state lack a form opened in this
            ' request, so a first display builds the tree again.
            If Not Page.IsPostBack Then
                Controls.Clear()
                m_Tree = Nothing
            End If
            CreateChildControls()

            m_Adjusting = True
            AdjustSelection(displayedState.Index, m_Tree.Nodes)
            m_Adjusting = False
        End Sub

        ''' <summary>
        ''' Walks the whole tree recursively. Each node is collapsed, its subtree is processed, and
        ''' then the node is expanded again. The node whose parsed Value equals the index becomes
        ''' selected with the Expand action, so clicking it again only toggles it. Every other node
        ''' gets SelectExpand. For example, with index 3 only the node whose Value is "3" ends up
        ''' selected. Int32.Parse throws on a value that is not a number, so node values must come
        ''' from AddNode.
        ''' </summary>
        Private Sub AdjustSelection(ByVal currentStateIndex As Integer, ByVal nodes As TreeNodeCollection)
            Dim s As System.Collections.IEnumerator = Nothing
            Dim tn As TreeNode

            Try
                s = nodes.GetEnumerator
                While s.MoveNext
                    tn = CType(s.Current, TreeNode)
                    tn.Expanded = False
                    If Int32.Parse(tn.Value) = currentStateIndex Then
                        tn.Selected = True
                        tn.SelectAction = TreeNodeSelectAction.Expand
                    Else
                        tn.Selected = False
                        tn.SelectAction = TreeNodeSelectAction.SelectExpand
                    End If

                    AdjustSelection(currentStateIndex, tn.ChildNodes)
                    tn.Expanded = True
                End While
            Finally
                ' The enumerator is disposed only if it implements IDisposable.
                If TypeOf (s) Is IDisposable Then CType(s, IDisposable).Dispose()
            End Try
        End Sub

        Private Function CreateTree(ByVal editState As IDataEditState) As TreeView
            Dim t As New TreeView

            AddNode(editState, t.Nodes)
            AddHandler t.SelectedNodeChanged, AddressOf SelectedNodeChanged
            Return t
        End Function

        ''' <summary>
        ''' The root is labelled with the translated "Root" and every other state with its
        ''' translated table name. A child whose key is Transient is skipped together with its whole
        ''' subtree. The Index stored as Value is what AdjustSelection and SelectedNodeChanged parse
        ''' back.
        ''' </summary>
        Private Sub AddNode(ByVal editState As IDataEditState, ByVal nodes As TreeNodeCollection)
            Dim tn As TreeNode
            Dim text As String

            If EditFacade.IsRoot(editState) Then
                text = Translator.Translate("Root", DesignMode)
            Else
                text = Translator.Translate(editState.Key.TableName)
            End If

            tn = New TreeNode(text, editState.Index.ToString)
            nodes.Add(tn)
            tn.SelectAction = TreeNodeSelectAction.SelectExpand

            If editState.Children.Length > 0 Then
                Dim st As IDataEditState

                For Each st In editState.Children
                    If Not st.Key.Transient Then
                        AddNode(st, tn.ChildNodes)
                    End If
                Next
            End If
            tn.Expanded = True
        End Sub

        ''' <summary>
        ''' Returns early during the load-time selection pass or when nothing is selected. Otherwise
        ''' it validates and saves the page, saves the data source if one exists, and looks up the
        ''' state by the selected node's index. Response.Redirect then ends the current response.
        ''' </summary>
        Private Sub SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            If m_Adjusting OrElse m_Tree.SelectedNode Is Nothing Then
                Return
            End If
            Diag.Assert(TypeOf Page Is Core.PageBase, "page should inherit PageBase")
            Dim basePage As Core.PageBase = CType(Me.Page, Core.PageBase)
            Me.Page.Validate()
            basePage.Save()

            Dim ds As Core.DBDataSource
            ds = basePage.GetDataSource(Nothing, Nothing)

            If Not ds Is Nothing Then
                Diag.Assert(Not ds Is Nothing, "unable to locate DBDataSource")
                ds.Save(True)
            End If

            Dim state As IDataEditState

            state = EditFacade.GetStateByIndex(Int32.Parse(m_Tree.SelectedNode.Value))
            Me.Page.Response.Redirect(state.Url)
        End Sub
    End Class
End Namespace
