' Grid column that places one ChildLink in every data cell and fills that link's key filter set
' when the cell is data-bound. InitializeCell copies the field's settings to each new link and
' takes the data source ID, and the target table when none is set, from the owning data-bound
' control. At binding time, ordinary rows key the link by their table's primary key columns.
' Transaction links instead read the form, key field and transaction number from fixed row columns
' and also choose the target page.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util

Namespace Controls
  <ToolboxData("<{0}:ChildLinkField runat=""server""/>")> _
  Public Class ChildLinkField : Inherits DataControlField

    Private m_TableType As DBTableType = DBTableType.Child
    Private m_TargetUrl As String = ""
    Private m_ImageUrl As String = ""
    Private m_Text As String = ""
    Private m_Target As String = ""
    Private m_TargetObjectName As String = ""
    Private m_TargetTable As String = ""
    Private m_IsTransactionLink As Boolean = False
    Private m_IsHistory As Boolean = False
    Private m_External As Boolean = False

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
    Public Overridable Property TargetUrl() As String
      Get
        Return (m_TargetUrl)
      End Get

      Set(ByVal Value As String)
        m_TargetUrl = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue("")> _
    Public Overridable Property Target() As String
      Get
        Return (m_Target)
      End Get

      Set(ByVal Value As String)
        m_Target = Value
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
     DefaultValue("")> _
    Public Property TargetTable() As String
      Get
        Return (m_TargetTable)
      End Get

      Set(ByVal Value As String)
        m_TargetTable = Value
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
     DefaultValue(False)> _
     Public Property IsTransactionLink() As Boolean
      Get
        Return (m_IsTransactionLink)
      End Get

      Set(ByVal Value As Boolean)
        m_IsTransactionLink = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue(False)> _
     Public Property IsHistory() As Boolean
      Get
        Return (m_IsHistory)
      End Get

      Set(ByVal Value As Boolean)
        m_IsHistory = Value
      End Set
    End Property

    <Category("Behavior"), _
     DefaultValue(False)> _
     Public Property External() As Boolean
      Get
        Return (m_External)
      End Get

      Set(ByVal Value As Boolean)
        m_External = Value
      End Set
    End Property

    Protected Overrides Function CreateField() As DataControlField
      Return New ChildLinkField()
    End Function

    ''' <summary>
    ''' The framework clones fields through CreateField and CopyProperties, so any property left out
    ''' of this list reverts to its default on the copy.
    ''' </summary>
    Protected Overrides Sub CopyProperties(ByVal newField As DataControlField)
      CType(newField, ChildLinkField).TargetUrl = Me.TargetUrl
      CType(newField, ChildLinkField).ImageUrl = Me.ImageUrl
      CType(newField, ChildLinkField).Text = Me.Text
      CType(newField, ChildLinkField).Target = Me.Target
      CType(newField, ChildLinkField).TableType = Me.TableType
      CType(newField, ChildLinkField).TargetTable = Me.TargetTable
      CType(newField, ChildLinkField).TargetObjectName = Me.TargetObjectName
      CType(newField, ChildLinkField).IsTransactionLink = Me.IsTransactionLink
      CType(newField, ChildLinkField).IsHistory = Me.IsHistory
      CType(newField, ChildLinkField).External = Me.External
      MyBase.CopyProperties(newField)
    End Sub

    Public Overrides Function Initialize(ByVal sortingEnabled As Boolean, ByVal control As System.Web.UI.Control) As Boolean
      MyBase.Initialize(sortingEnabled, control)
      Return False
    End Function

    Public Overrides Sub InitializeCell(ByVal cell As DataControlFieldCell, ByVal cellType As DataControlCellType, _
                   ByVal rowState As DataControlRowState, ByVal rowIndex As Integer)

      MyBase.InitializeCell(cell, cellType, rowState, rowIndex)

      If (cellType = DataControlCellType.DataCell) Then
        Dim ctrl As New Controls.ChildLink
        ctrl.Text = Me.Text
        ctrl.ImageUrl = Me.ImageUrl
        ctrl.TableType = Me.TableType
        ctrl.TargetUrl = Me.TargetUrl
        ctrl.Target = Me.Target
        ' Only External changes the link's edit mode; otherwise the link keeps EditMode.None.
        If Me.External Then
            ctrl.EditMode = EditMode.External
        End If

        ' With no target table configured, the owning grid's DataMember is used. This cast, like
        ' the DataSourceID one below, requires the field's control to be a DataBoundControl.
        If (StringHelper.Nihil(m_TargetTable, False)) Then
          ctrl.TargetTable = CType(Control, DataBoundControl).DataMember
        Else
          ctrl.TargetTable = Me.m_TargetTable
        End If
        ctrl.TargetObjectName = Me.m_TargetObjectName
        ctrl.DataSourceID = CType(Control, DataBoundControl).DataSourceID

        ' The Insert flag is tested bitwise, so rows in insert state, and fields that are not
        ' visible, get no link. The data-binding handler is attached only to links that are added.
        If Me.Visible AndAlso _
            (rowState And DataControlRowState.Insert) = 0 Then
          AddHandler ctrl.DataBinding, AddressOf Me.Link_DataBinding
          cell.Controls.Add(ctrl)
        End If
      End If

    End Sub

    Private Sub Link_DataBinding(ByVal sender As Object, ByVal e As EventArgs)
      Dim ctrl As Controls.ChildLink = CType(sender, Controls.ChildLink)

      ' In design mode no row data is read; only the display settings are copied onto the link.
      If (Me.DesignMode) Then
        ' Save display values in the viewstate
        ctrl.Text = Me.Text
        ctrl.ImageUrl = Me.ImageUrl
        ctrl.TargetUrl = Me.TargetUrl
        ctrl.Target = Me.Target
      Else

        Dim linkFilterSet As FilterSet = New FilterSet()
        ' The bound item must be a DataRowView; the code indexes its columns by name.
        Dim dataItem As DataRowView = CType(DataBinder.GetDataItem(ctrl.NamingContainer), DataRowView)

        'Modification below is added to support transactional child links
        If m_IsTransactionLink Then
          ' The transaction path requires TargetForm, KeyField, TransactionNumber, CompanyID,
          ' DivisionID and DepartmentID columns in the row. For example, with IsHistory set, a
          ' TargetForm of "OrderHeader" becomes "OrderHeaderHistory", which then does not take the
          ' fixed OrderHeader URL below.
          Dim formName As String = CType(dataItem("TargetForm"), String)
          If m_IsHistory Then
            formName = formName & "History"
          End If
          Dim keyFieldName As String = CType(dataItem("KeyField"), String)

          linkFilterSet("CompanyID") = dataItem("CompanyID")
          linkFilterSet("DivisionID") = dataItem("DivisionID")
          linkFilterSet("DepartmentID") = dataItem("DepartmentID")
          ' The key column name comes from the row's KeyField value, and the transaction number is
          ' its value.
          linkFilterSet(keyFieldName) = dataItem("TransactionNumber")

          ctrl.TargetTable = formName
          ctrl.TargetObjectName = formName

          Dim transactionNumber As String = CType(dataItem("TransactionNumber"), String)
          ' Only the exact name "OrderHeader" gets the fixed page with an OrderNumber query
          ' string; every other form name is resolved by TransactionScreenHelper.
          If (ctrl.TargetObjectName = "OrderHeader") Then
            'For audit trail work order doesn't show the goods in let's sell it link
            Dim url As String = "../../EnterpriseASPAR/CustomOrder/OrderHeaderDetails.aspx"
            ctrl.TargetUrl = url & "?OrderNumber=" & transactionNumber

          Else
            ctrl.TargetUrl = TransactionScreenHelper.GetTransactionScreenUrl(formName)
          End If

        Else

          Dim dataKeyField As DataColumn
          ' A table without a primary key yields an empty filter set, which ChildLink treats as a
          ' new record when deciding whether it is enabled.
          For Each dataKeyField In dataItem.DataView.Table.PrimaryKey
            Diag.Dbg("filterSet({0}) <- <{1}>", dataKeyField.ColumnName, dataItem(dataKeyField.ColumnName))
            linkFilterSet(dataKeyField.ColumnName) = dataItem(dataKeyField.ColumnName)
          Next
        End If
          ' Assigning the filter set makes the link recompute its enabled state right away.
          ctrl.FilterSet = linkFilterSet

      End If

    End Sub

    ''' <summary>
    ''' An empty body means this field raises no objection when the owning control checks for
    ''' callback support.
    ''' </summary>
    Public Overrides Sub ValidateSupportsCallback()
      ' do nothing
    End Sub

  End Class
End Namespace
