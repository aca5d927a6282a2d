' Static helpers for Web Forms pages that find controls by ID anywhere in a control tree, read
' AutoPostBack from common input controls, and move DetailsView or FormView controls between edit
' mode and saving. A save runs SaveView, then InEditMode, then UpdateItem, and optionally
' SwitchToEditMode. For a DetailsView, SwitchToEditMode rebinds and then enables each value cell
' according to the data source. Argument and validation errors raised by an update go to
' ASPError.ShowModal with the page, not to the caller.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseCommon
Imports EnterpriseCommon.Validation

Namespace Core
Public Class ControlHelper
    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the first match at any depth, even inside nested naming
    ''' containers. The container's own ID is not checked. Returns Nothing if no control matches;
    ''' an empty id matches no control, not one without an ID.
    ''' </summary>
    Public Shared Function GetControl(ByVal container As Control, ByVal id As String) As Control
        For Each c As Control In container.Controls
            If c.ID IsNot Nothing AndAlso c.ID = id Then Return c
            Dim inner As Control = GetControl(c, id)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The ids are separated by semicolons, and each one is resolved by GetControl in order. Ids
    ''' that match nothing are dropped, so "a;x;b" with no "x" gives two controls. A repeated id
    ''' adds the same control twice.
    ''' </summary>
    Public Shared Function GetControls(ByVal container As Control, ByVal ids As String) As ArrayList
        Dim res As New ArrayList
        For Each id As String In ids.Split(";"c)
            Dim c As Control = GetControl(container, id)
            If c IsNot Nothing Then res.Add(c)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Any control type not tested here returns False. DropDownList, RadioButtonList and the other
    ''' list controls are caught by the ListControl test.
    ''' </summary>
    Public Shared Function UsesAutoPostBack(ByVal control As Control) As Boolean
        If TypeOf (control) Is ListControl Then Return CType(control, ListControl).AutoPostBack
        If TypeOf (control) Is CheckBox Then Return CType(control, CheckBox).AutoPostBack
        If TypeOf (control) Is TextBox Then Return CType(control, TextBox).AutoPostBack
        If TypeOf (control) Is EnterpriseASPClient.Controls.PopupControl Then Return CType(control, EnterpriseASPClient.Controls.PopupControl).AutoPostBack
        Return False
    End Function

    Public Shared Function InEditMode(ByVal view As Control) As Boolean
        If TypeOf (view) Is DetailsView Then Return CType(view, DetailsView).CurrentMode = DetailsViewMode.Edit
        If TypeOf (view) Is FormView Then Return CType(view, FormView).CurrentMode = FormViewMode.Edit
        Return False
    End Function

    Private Shared Function ShouldEnableField(ByVal dataSource As DBDataSource, ByVal view As DetailsView, ByVal index As Integer) As Boolean
        ' A row index past the declared Fields, such as a row with no matching field, stays
        ' enabled.
        If index >= view.Fields.Count Then Return True
        Dim field As DataControlField = view.Fields(index)
        If TypeOf (field) Is BoundField Then Return dataSource.ShouldEnableField(view.DataMember, CType(field, BoundField).DataField)
        If TypeOf (field) Is CheckBoxField Then Return dataSource.ShouldEnableField(view.DataMember, CType(field, CheckBoxField).DataField)
        ' Only BoundField and CheckBoxField name a data field to ask the data source about, so all
        ' other field types stay enabled.
        Return True
    End Function

    Public Shared Sub ApplyFieldEnabling(ByVal dataSource As DBDataSource, ByVal view As DetailsView)
        ' Counts only DataRow rows so that header, footer and pager rows do not shift the mapping
        ' to view.Fields. A row with one cell still moves the index on.
        Dim fieldIdx As Integer = 0
        For Each row As DetailsViewRow In view.Rows
            If row.RowType = DataControlRowType.DataRow Then
                If row.Cells.Count > 1 Then
                    ' Cell 0 holds the header text and cell 1 holds the value or editor.
                    row.Cells(1).Enabled = ShouldEnableField(dataSource, view, fieldIdx)
                End If
                fieldIdx += 1
            End If
        Next
    End Sub

    Public Shared Sub SwitchToEditMode(ByVal dataSource As DBDataSource, ByVal view As Control)
        If TypeOf (view) Is DetailsView Then
            CType(view, DetailsView).ChangeMode(DetailsViewMode.Edit)
            ' Binds now, so the enabling applies to the edit rows that are rendered.
            view.DataBind()
            ApplyFieldEnabling(dataSource, CType(view, DetailsView))
        ElseIf TypeOf (view) Is FormView Then
            CType(view, FormView).ChangeMode(FormViewMode.Edit)
        End If
    End Sub

    Public Shared Function UpdateItem(ByVal view As Control, ByVal causesValidation As Boolean) As Boolean
        Try
            If TypeOf (view) Is DetailsView Then
                CType(view, DetailsView).UpdateItem(causesValidation)
            ElseIf TypeOf (view) Is FormView Then
                CType(view, FormView).UpdateItem(causesValidation)
            End If
            ' Also returns True when the view is neither a DetailsView nor a FormView, because
            ' nothing is updated then.
            Return True
        Catch e As ArgumentException
            ' The message needs view.Parent to be set. Exceptions of other types are not caught
            ' and reach the caller.
            ASPError.ShowModal(e.Message, view.Parent.Page)
            Return False
        Catch e As ValidationException
            ASPError.ShowModal(e.Message, view.Parent.Page)
            Return False
        End Try
    End Function

    Public Shared Sub SaveView(ByVal dataSource As DBDataSource, ByVal view As Control, Optional ByVal editAgain As Boolean = False)
        EnterpriseCommon.Diagnostics.Diag.Trace(view.ID, editAgain)
        If InEditMode(view) Then
            UpdateItem(view, False)
            ' This runs whatever UpdateItem returned, so the view goes back to edit mode even
            ' after a failed update.
            If editAgain Then
                SwitchToEditMode(dataSource, view)
            End If
        End If
    End Sub

End Class
End Namespace
