' Renders a one-row table as a group header, with a title label in the left cell and action
' controls in the right. Action controls appear only when GroupType is LinkDetailGroup. A
' ChildLink for adding is configured from the Target* and lookup properties. A LinkButton for
' editing searches the page for the control with TargetViewID and hands it, with this panel's data
' source, to ControlHelper.SwitchToEditMode. The data source is resolved lazily from DataSourceID
' through the page and cached. Both controls are enabled only when their flag is set and the data
' source reports CanUpdate.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseClient.Edit

Namespace Controls

    <ToolboxData("<{0}:GroupActionPanel runat=""server""/>")> _
    Public Class GroupActionPanel
        Inherits CompositeControl

        ''' <summary>
        ''' This ID is passed to the page's GetDataSource. While it is Nothing, no data source is
        ''' resolved.
        ''' </summary>
        Private m_DataSourceID As String

        ''' <summary>
        ''' Filled on the first non-design-mode read of DBDataSource and reused afterwards.
        ''' </summary>
        Private m_DBDataSource As Core.DBDataSource

        Private m_Title As String
        Private m_TitleNew As String
        Private m_TitleEdit As String
        ''' <summary>
        ''' The three skin IDs apply to the table, to the title label, and to both action controls
        ''' respectively.
        ''' </summary>
        Private m_SkinTable As String = "groupHeaderSkin"
        Private m_SkinHeader As String = "groupCaptionSkin"
        Private m_SkinButton As String = "groupHeaderButtonSkin"

        Private m_TargetViewID As String
        Private m_TargetObjectName As String
        Private m_TargetTable As String
        Private m_TargetUrl As String
        Private m_EditMode As EditMode
        Private m_LookupRelationName As String


        Private m_NewEnabled As Boolean = True
        Private m_EditEnabled As Boolean = True
        Private m_NewVisible As Boolean = True
        Private m_EditVisible As Boolean = True

        ''' <summary>
        ''' With this default, AddButtons creates no action controls; only LinkDetailGroup produces
        ''' them.
        ''' </summary>
        Private m_GroupType As Core.GroupType = Core.GroupType.MainDetailGroup

        Public Property [DataSourceID]() As String
            Get
                Return m_DataSourceID
            End Get
            Set(ByVal Value As String)
                m_DataSourceID = Value
            End Set
        End Property

        ''' <summary>
        ''' Assumes the hosting page derives from PageBase; any other page makes the cast throw.
        ''' </summary>
        Private ReadOnly Property [MyPage]() As Core.PageBase
            Get
                Return CType(Page, Core.PageBase)
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing in design mode or when DataSourceID is unset. A found data source is
        ''' cached, but a Nothing result is not cached, so the lookup repeats on the next read.
        ''' </summary>
        Private ReadOnly Property [DBDataSource]() As Core.DBDataSource
            Get
                If Me.DesignMode Then
                    Return Nothing
                End If

                If m_DBDataSource Is Nothing Then
                    If Me.DataSourceID Is Nothing Then
                        Return Nothing
                    End If

                    m_DBDataSource = MyPage.GetDataSource(DataSourceID, Nothing)
                End If
                Return m_DBDataSource
            End Get
        End Property

        Public Property [GroupType]() As Core.GroupType
            Get
                Return m_GroupType
            End Get
            Set(ByVal value As Core.GroupType)
                m_GroupType = value
            End Set
        End Property

        ''' <summary>
        ''' Text of the label in the left cell. TitleNew and TitleEdit are the texts of the new link
        ''' and the edit button.
        ''' </summary>
        Public Property Title() As String
            Get
                Return m_Title
            End Get
            Set(ByVal Value As String)
                m_Title = Value
            End Set
        End Property

        Public Property TitleNew() As String
            Get
                Return m_TitleNew
            End Get
            Set(ByVal Value As String)
                m_TitleNew = Value
            End Set
        End Property

        Public Property TitleEdit() As String
            Get
                Return m_TitleEdit
            End Get
            Set(ByVal Value As String)
                m_TitleEdit = Value
            End Set
        End Property

        Public Property [SkinTable]() As String
            Get
                Return m_SkinTable
            End Get
            Set(ByVal Value As String)
                m_SkinTable = Value
            End Set
        End Property

        Public Property [SkinHeader]() As String
            Get
                Return m_SkinHeader
            End Get
            Set(ByVal Value As String)
                m_SkinHeader = Value
            End Set
        End Property

        Public Property [SkinButton]() As String
            Get
                Return m_SkinButton
            End Get
            Set(ByVal Value As String)
                m_SkinButton = Value
            End Set
        End Property

        ''' <summary>
        ''' Used by FindTargetView to locate the view that the edit button switches into edit mode.
        ''' </summary>
        Public Property [TargetViewID]() As String
            Get
                Return m_TargetViewID
            End Get
            Set(ByVal Value As String)
                m_TargetViewID = Value
            End Set
        End Property


        ''' <summary>
        ''' These target values, EditMode and LookupRelationName, are copied unchanged onto the
        ''' ChildLink.
        ''' </summary>
        Public Property TargetObjectName() As String
            Get
                Return m_TargetObjectName
            End Get
            Set(ByVal Value As String)
                m_TargetObjectName = Value
            End Set
        End Property

        Public Property [TargetTable]() As String
            Get
                Return m_TargetTable
            End Get
            Set(ByVal Value As String)
                m_TargetTable = Value
            End Set
        End Property

        Public Property TargetUrl() As String
            Get
                Return m_TargetUrl
            End Get
            Set(ByVal Value As String)
                m_TargetUrl = Value
            End Set
        End Property

        Public Property EditMode() As EditMode
            Get
                Return m_EditMode
            End Get
            Set(ByVal Value As EditMode)
                m_EditMode = Value
            End Set
        End Property

        Public Property LookupRelationName() As String
            Get
                Return m_LookupRelationName
            End Get
            Set(ByVal Value As String)
                m_LookupRelationName = Value
            End Set
        End Property

        ''' <summary>
        ''' The Enabled flags are ANDed with DBDataSource.CanUpdate. The Visible flags decide
        ''' whether the control is created at all.
        ''' </summary>
        Public Property NewEnabled() As Boolean
            Get
                Return m_NewEnabled
            End Get
            Set(ByVal Value As Boolean)
                m_NewEnabled = Value
            End Set
        End Property

        Public Property EditEnabled() As Boolean
            Get
                Return m_EditEnabled
            End Get
            Set(ByVal Value As Boolean)
                m_EditEnabled = Value
            End Set
        End Property

        Public Property NewVisible() As Boolean
            Get
                Return m_NewVisible
            End Get
            Set(ByVal Value As Boolean)
                m_NewVisible = Value
            End Set
        End Property

        Public Property EditVisible() As Boolean
            Get
                Return m_EditVisible
            End Get
            Set(ByVal Value As Boolean)
                m_EditVisible = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds table, row, then the left cell with the title and the right cell with the
        ''' actions, which fixes their rendered order.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            MyBase.CreateChildControls()
            Dim row As TableRow = AddRow(AddTable())
            AddHeader(AddCell(row, HorizontalAlign.Left))
            AddButtons(AddCell(row, HorizontalAlign.Right))
        End Sub

        ''' <summary>
        ''' Each generated control has view state turned off, so its contents come from the current
        ''' property values every time the children are created.
        ''' </summary>
        Private Function AddTable() As Table
            Dim t As New Table
            t.SkinID = m_SkinTable
            t.EnableViewState = False
            Controls.Add(t)
            Return t
        End Function

        Private Function AddRow(ByVal tbl As Table) As TableRow
            Dim tr As New TableRow
            tr.EnableViewState = False
            tbl.Rows.Add(tr)
            Return tr
        End Function

        Private Function AddCell(ByVal row As TableRow, ByVal align As HorizontalAlign) As TableCell
            Dim tc As New TableCell
            tc.HorizontalAlign = align
            tc.EnableViewState = False
            row.Cells.Add(tc)
            Return tc
        End Function

        Private Sub AddHeader(ByVal cell As TableCell)
            Dim l As New Label
            l.SkinID = m_SkinHeader
            l.EnableViewState = False
            l.Text = m_Title
            cell.Controls.Add(l)
        End Sub

        ''' <summary>
        ''' When GroupType is LinkDetailGroup and a control is to be shown, CanUpdate is read from
        ''' DBDataSource. A data source must therefore resolve through DataSourceID, or the property
        ''' access throws.
        ''' </summary>
        Private Sub AddButtons(ByVal cell As TableCell)
            Dim processingState As IDataEditState

            If m_NewVisible Or m_EditVisible Then
                If m_GroupType = Core.GroupType.LinkDetailGroup Then
                    processingState = DBDataSource.State
                End If
            End If

            If m_NewVisible And m_GroupType = Core.GroupType.LinkDetailGroup Then
                Dim l As New ChildLink
                l.Text = m_TitleNew
                l.SkinID = m_SkinButton
                l.EnableViewState = False
                ' For example, NewEnabled True with CanUpdate False gives a visible but disabled
                ' link.
                l.Enabled = m_NewEnabled And DBDataSource.CanUpdate
                ' The link gets the same DataSourceID, so it resolves the same data source through
                ' the page.
                l.DataSourceID = DataSourceID
                l.TargetObjectName = m_TargetObjectName
                l.TargetTable = m_TargetTable
                l.TargetUrl = m_TargetUrl
                l.EditMode = m_EditMode
                l.LookupRelationName = m_LookupRelationName
                cell.Controls.Add(l)
            End If

            If m_EditVisible And m_GroupType = Core.GroupType.LinkDetailGroup Then
                Dim l As New LinkButton
                l.Text = m_TitleEdit
                l.SkinID = m_SkinButton
                l.EnableViewState = False
                l.Enabled = m_EditEnabled And DBDataSource.CanUpdate
                ' The handler is attached whenever the children are created, so the recreated
                ' button carries it again on a postback.
                AddHandler l.Click, AddressOf btnEdit_Click
                cell.Controls.Add(l)
            End If
        End Sub

        ''' <summary>
        ''' Depth-first search that checks each control before its descendants and earlier siblings
        ''' before later ones, returning the first ID match. VB string equality treats Nothing as
        ''' "", so with TargetViewID unset the first control without an ID is returned. Returns
        ''' Nothing when nothing matches.
        ''' </summary>
        Private Function FindTargetView(ByVal container As Control) As Control
            Dim c As IEnumerator = Nothing
            Dim v, rc As Control

            Try
                c = container.Controls.GetEnumerator
                While c.MoveNext
                    v = CType(c.Current, Control)
                    If v.ID = m_TargetViewID Then
                        Return v
                    End If
                    rc = FindTargetView(v)
                    If Not rc Is Nothing Then
                        Return rc
                    End If
                End While
            Finally
                If TypeOf c Is IDisposable Then
                    CType(c, IDisposable).Dispose()
                End If
            End Try

            Return Nothing
        End Function

        Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim targetView As Control

            ' The search starts at the page, and a Nothing result is passed on to SwitchToEditMode
            ' as is.
            targetView = FindTargetView(Me.Page)

            Core.ControlHelper.SwitchToEditMode(DBDataSource, targetView)
        End Sub
    End Class
End Namespace
