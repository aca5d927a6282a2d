' Renders one link or image button that, on click, saves the page's data and then either opens a
' new child row for inline editing in a grid or navigates to another page keyed by the row the
' link belongs to. Its enabled state is recomputed on every load and whenever the filter set is
' assigned. A link whose filter set is empty is enabled only when the data source allows the
' matching update or insert. On the navigation path the sequence is: save, locate the target row,
' PartialAccept, rebuild the filter set from that row's post-accept values, and build a data key
' from the configured properties.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util

Namespace Controls
  <ToolboxData("<{0}:ChildLink runat=""server""/>")> _
  Public Class ChildLink : Inherits System.Web.UI.WebControls.CompositeControl

    Private m_TableType As DBTableType = DBTableType.Child
    Private m_Text As String = ""
    Private m_ImageUrl As String = ""
    Private m_DataSourceID As String = ""
    Private m_TargetUrl As String = ""
    Private m_TargetTable As String = ""
    Private m_LinkButton As LinkButton = Nothing
    Private m_ImageButton As ImageButton = Nothing
    Private m_Target As String = ""
    Private m_Inline As Boolean = False
    ''' <summary>
    ''' Left as Nothing until assigned; HandleClick asserts it is set only on the inline path.
    ''' </summary>
    Private m_GridID As String
    Private m_TargetObjectName As String = ""
    Private m_SkinID As String
    Private m_EditMode As EditMode = EditMode.None
    Private m_LookupRelationName As String
    ''' <summary>
    ''' Set only while AddGridInlineRow runs grid.DataBind: the new row object is stored first, and
    ''' GridRowDataBound writes back the index of the grid row bound to it, or leaves -1.
    ''' </summary>
    Private m_TargetRowIndex As Int32
    Private m_TargetRowObject As Object

    ''' <summary>
    '''   Current Skin ID.
    ''' </summary>
    Public Overrides Property SkinID() As String
      Get
        ' The getter always returns Nothing, while the setter keeps the value. The stored ID is
        ' passed only to the inner LinkButton in CreateChildControls and never to the ImageButton.
        Return Nothing
      End Get
      Set(ByVal Value As String)
        m_SkinID = Value
      End Set
    End Property

    <IDReferenceProperty(GetType(DataSourceControl))> _
    Public Property DataSourceID() As String
      Get
        Return (m_DataSourceID)
      End Get

      Set(ByVal Value As String)
        m_DataSourceID = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue(DBTableType.Child)> _
     Public Property TableType() As DBTableType
      Get
        Return (m_TableType)
      End Get

      Set(ByVal Value As DBTableType)
        m_TableType = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue("")> _
    Public Property TargetUrl() As String
      Get
        Return (m_TargetUrl)
      End Get

      Set(ByVal Value As String)
        m_TargetUrl = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue("")> _
    Public Property Target() As String
      Get
        Return (m_Target)
      End Get

      Set(ByVal Value As String)
        m_Target = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue("")> _
    Public Property TargetTable() As String
      Get
        Return (m_TargetTable)
      End Get

      Set(ByVal Value As String)
        m_TargetTable = Value
      End Set
    End Property

    <Category("Appearance"), _
     DefaultValue("")> _
    Public Property Text() As String
      Get
        Return (m_Text)
      End Get

      Set(ByVal Value As String)
        m_Text = Value

      End Set
    End Property

    <Category("Appearance"), _
     DefaultValue("")> _
    Public Property ImageUrl() As String
      Get
        Return (m_ImageUrl)
      End Get

      Set(ByVal Value As String)
        m_ImageUrl = Value

      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue(False)> _
    Public Property Inline() As Boolean
      Get
        Return (m_Inline)
      End Get

      Set(ByVal Value As Boolean)
        m_Inline = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue("")> _
    Public Property GridID() As String
      Get
        Return (m_GridID)
      End Get

      Set(ByVal Value As String)
        m_GridID = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue("")> _
    Public Property TargetObjectName() As String
      Get
        Return (m_TargetObjectName)
      End Get

      Set(ByVal Value As String)
        m_TargetObjectName = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue(EditMode.None)> _
    Public Property EditMode() As EditMode
      Get
        Return (m_EditMode)
      End Get

      Set(ByVal Value As EditMode)
        m_EditMode = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue("")> _
    Public Property LookupRelationName() As String
      Get
        Return (m_LookupRelationName)
      End Get

      Set(ByVal Value As String)
        m_LookupRelationName = Value
      End Set
    End Property

    <Browsable(False)> _
    Friend Property FilterSet As FilterSet
      Get
        ' The set lives in ViewState as a jagged string array, and each read builds a fresh
        ' FilterSet. Changes to a returned set therefore do not persist until it is assigned back.
        ' With nothing stored, the getter yields an empty set, which IsNewRecord treats as new.
        If ViewState("FilterSet") Is Nothing Then
          Return New FilterSet
        Else
          Return (FilterSet.CreateFromJaggedArray(CType(ViewState("FilterSet"), String()())))
        End If
      End Get

      Set(ByVal Value As FilterSet)
        ' Assigning re-runs CheckState at once, so Enabled follows the new key. That call needs
        ' the page to be a PageBase and the data source to resolve.
        ViewState("FilterSet") = Value.ToJaggedArray()
        CheckState()
      End Set

    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Protected Overrides Sub CreateChildControls()
      MyBase.CreateChildControls()
      ' When StringHelper.Nihil holds for the image URL, a text LinkButton is built. Otherwise an
      ' ImageButton is built, and the text becomes its alternate text and tooltip only when Nihil
      ' does not hold for it.
      If StringHelper.Nihil(Me.m_ImageUrl, False) Then
        Me.m_LinkButton = New LinkButton
        Me.m_LinkButton.SkinID = Me.m_SkinID
        Me.m_LinkButton.Text = Me.m_Text
        AddHandler Me.m_LinkButton.Click, AddressOf Me.HandleClick
        Me.Controls.Add(Me.m_LinkButton)
      Else
        Me.m_ImageButton = New ImageButton
        If Not StringHelper.Nihil(Me.m_Text, False) Then
          Me.m_ImageButton.AlternateText = Me.m_Text
          Me.m_ImageButton.ToolTip = Me.m_Text
        End If
        Me.m_ImageButton.ImageUrl = Me.m_ImageUrl
        ' The fixed ID stays unique because the composite is its own naming container, so each
        ' ChildLink's image button gets a stable client ID across postbacks.
        Me.m_ImageButton.ID = "id"
        ' ImageButton.Click uses ImageClickEventHandler. Going through IButtonControl exposes a
        ' plain EventHandler Click, so both button kinds share HandleClick.
        AddHandler CType(Me.m_ImageButton, IButtonControl).Click, AddressOf Me.HandleClick
        Me.Controls.Add(Me.m_ImageButton)
      End If
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
      MyBase.OnLoad(e)
      Me.CheckState()
    End Sub

    Private Function IsNewRecord() As Boolean
      ' No key values means no existing record is identified.
      Return ((Me.FilterSet Is Nothing) OrElse (Me.FilterSet.Count = 0))
    End Function

    Private Sub CheckState()
      If Me.IsNewRecord Then
        ' enable the ChildLink if the appropriate CanCommand is set
        Dim ds As DBDataSource = CType(Page, PageBase).GetDataSource(m_DataSourceID, Nothing)

        If ds.State.Key.TableType = DBTableType.Child Then
          Me.Enabled = ds.CanUpdate
        ElseIf ds.State.Key.TableType = DBTableType.Root Then
          Me.Enabled = ds.CanInsert
        End If
      Else
        Me.Enabled = True
      End If
    End Sub

    Private Sub GridRowDataBound(ByVal sender As Object, ByVal args As GridViewRowEventArgs)
      ' Reference comparison: only the exact object returned by AddNew matches.
      If args.Row.DataItem Is m_TargetRowObject Then
        m_TargetRowIndex = args.Row.RowIndex
      End If
    End Sub
    Private Sub AddGridInlineRow(ByVal dataSource As DBDataSource, ByVal grid As GridView)

      ' save values
      CType(Page, PageBase).SaveAndContinueEdit(False)

      ' When this save fails, the method stops before touching the grid.
      If Not dataSource.Save(False) Then
        Return ' error -- do not proceed
      End If

      Dim clientView As IView
      ' A root-level data source stops here after saving, and no inline row is added.
      If dataSource.State.Key.TableType = DBTableType.Root Then
        Return
      End If

      Diag.Assert(Not grid.DataMember Is Nothing, "grid.DataMember not specified")
      clientView = dataSource.GetClientView(grid.DataMember)
      ' The new row starts with an empty filter set. The returned object is kept so that
      ' GridRowDataBound can pick out its grid row during the rebind.
      m_TargetRowObject = clientView.AddNew(New FilterSet())

      ' The handler is attached only for this DataBind call, and Finally detaches it even if
      ' binding throws, so later binds cannot overwrite m_TargetRowIndex.
      AddHandler grid.RowDataBound, AddressOf GridRowDataBound
      Try
        ' The -1 sentinel survives when the new row is not among the rows bound (for example, on
        ' another grid page); EditIndex is then left unchanged.
        m_TargetRowIndex = -1
        grid.DataBind()
      Finally
        RemoveHandler grid.RowDataBound, AddressOf GridRowDataBound
      End Try

      If (m_TargetRowIndex >= 0) Then
        grid.EditIndex = m_TargetRowIndex
      End If

    End Sub
    Protected Sub HandleClick(ByVal sender As Object, ByVal e As System.EventArgs)

      ' The asserts document the preconditions: DataSourceID and TargetTable set, the page
      ' deriving from PageBase, and the data source found.
      Diag.Assert(Not StringHelper.Nihil(Me.m_DataSourceID, False), _
        "DataSourceID not specified")
      Diag.Assert(Not StringHelper.Nihil(Me.m_TargetTable, False), _
        "TargetTable not specified")
      Diag.Assert(TypeOf Page Is PageBase, "page should inherit PageBase")

      Dim basePage As PageBase = CType(Me.Page, PageBase)
      Dim dataSource As DBDataSource = basePage.GetDataSource(Me.m_DataSourceID, Nothing)
      Diag.Assert(Not dataSource Is Nothing, "unable to locate DBDataSource")

      Dim targetObjectName As String

      If Me.m_Inline Then
        Diag.Assert(Not StringHelper.Nihil(Me.m_GridID, False), _
          "GridID not specified")

        Dim grid As GridView = CType( _
          ControlHelper.GetControl( _
          basePage, _
          Me.m_GridID _
          ), _
        GridView)
        Diag.Assert( _
          Not (grid Is Nothing), _
          "grid not found: {0}", _
          Me.m_GridID _
        )
        Me.AddGridInlineRow(dataSource, grid)
      Else

        ' A failing page save is shown to the user as a client alert, and the click ends with no
        ' navigation.
        Try
          basePage.Save()
        Catch ex As Exception
          OnLoadActions.Alert(Me.Page, New ClientError(ex).Message)
          Return
        End Try

        ' persist the top-level record
        dataSource.Save(True)

        Dim targetRow As System.Data.DataRow
        Diag.Assert(Not StringHelper.Nihil(Me.m_TargetUrl, False), "TargetUrl not specified")
        targetRow = Nothing
        ' The target row is located by the current filter set before PartialAccept, because the
        ' row's key values are re-read from that same DataRow afterwards.
        If (Not Me.FilterSet Is Nothing AndAlso Me.FilterSet.Count > 0 _
          AndAlso dataSource.State.BusinessObject.DataSet.Tables.Contains(Me.m_TargetTable) _
        ) Then
          ' add child row of the selected row in the grid
          Dim rowView As DataRowView = DataHelper.FindRowView( _
            dataSource.State.BusinessObject.DataSet.Tables( _
              Me.m_TargetTable _
            ).DefaultView, _
            Me.FilterSet, _
            False _
          )
          ' When no row matches, the event is logged and the click ends silently.
          If rowView Is Nothing Then
            Diag.Dbg("unable to locate target row: {0}", Me.FilterSet)
            Return
          End If
          targetRow = rowView.Row

        End If

        ' When PartialAccept returns False, nothing navigates.
        If (Not dataSource.PartialAccept()) Then
          Return
        End If

        If (Not targetRow Is Nothing) Then
          Dim newFilterSet As FilterSet = New FilterSet()
          ' Only the keys already in the filter set are copied, each taking the value the row
          ' holds after PartialAccept. The assignment then re-runs CheckState.
          For Each key As String In Me.FilterSet.Keys
            newFilterSet.Add(key, targetRow(key))
          Next
          Diag.Dbg("new filter set after PartialAccept(): {0}", newFilterSet)
          Me.FilterSet = newFilterSet
        End If

        targetObjectName = Me.m_TargetObjectName
        ' When no target object name is configured, the data source's own object name is used.
        If (StringHelper.Nihil(targetObjectName, False)) Then
          targetObjectName = dataSource.ObjectName
        End If

        Dim targetDataKey As New DBDataKey( _
          targetObjectName, _
          Me.m_TargetTable, _
          Me.m_TableType, _
          False, _
          EditMode.None _
        )
        targetDataKey.FilterSet = Me.FilterSet
        ' The key is constructed with EditMode.None, and that value is replaced here by the
        ' configured edit mode.
        targetDataKey.EditMode = Me.m_EditMode
        If (Not StringHelper.Nihil(Me.m_LookupRelationName, False)) Then
          targetDataKey.LookupRelationName = Me.m_LookupRelationName
        End If

        ' For "_blank", the redirect URL carries only the filter set's command key as its query
        ' string. The target table, edit mode and lookup relation travel only through JumpToKey.
        If Me.Target = "_blank" Then
          OnLoadActions.Redirect(basePage, _
                Me.m_TargetUrl & "?" & targetDataKey.FilterSet.ToCommandKey() _
            )
        Else
          dataSource.JumpToKey( _
            Me.m_TargetUrl, _
            targetDataKey _
          )
        End If

      End If
    End Sub

  End Class
End Namespace
