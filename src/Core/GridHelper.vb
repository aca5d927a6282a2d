' Adjusts the command buttons of a GridView row. It can disable edit or delete buttons, or attach
' client-side click scripts that ask for confirmation, or that show a translated alert and block
' the postback. Buttons are found by scanning each cell's controls for web controls that implement
' IButtonControl and have the CommandName "edit" or "delete" in any letter case. Scripts go
' through SetOnClientClick, and each call replaces any script set earlier on the same button, so
' the last call on a row wins. It also maps a grid row back to its DataRowView through the table's
' primary key, and forces validation on the grid's button fields.
Imports EnterpriseCommon
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseClient.Controls
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Core
    
    Public Class GridHelper

        ''' <summary>
        ''' The private constructor leaves the class usable only through its shared members.
        ''' </summary>
        Private Sub New()
            'empty
        End Sub

        ''' <summary>
        ''' Climbs Parent links from the row until it meets a GridView. If the chain ends first,
        ''' Diag.Fail is called and Nothing is returned, so callers expect the row to sit inside a
        ''' GridView.
        ''' </summary>
        Private Shared Function GetGrid(ByVal row As GridViewRow) As GridView
            Dim ctrl As Control = row
            Do
                ctrl = ctrl.Parent
                If ctrl Is Nothing Then
                    Diag.Fail("unable to locate parent GridView for GridViewRow")
                    Return Nothing
                End If
            Loop While Not TypeOf ctrl Is GridView
            Return DirectCast(ctrl, GridView)
        End Function

        ''' <summary>
        ''' Disables the buttons of the action only, so a field that shows both edit and delete
        ''' keeps the other one.
        ''' </summary>
        Private Shared Sub DisableCell(ByVal cell As TableCell, ByVal actionType As GridActionType)
            ' The DirectCast cannot fail, because IsDeleteButton and IsEditButton accept only
            ' controls that are WebControls.
            For Each ctrl As Control In cell.Controls
                If If(actionType = GridActionType.Delete, IsDeleteButton(ctrl), IsEditButton(ctrl)) Then
                    Dim webCtrl As WebControl = DirectCast(ctrl, WebControl)
                    webCtrl.Enabled = False
                End If
            Next
        End Sub

        ''' <summary>
        ''' True when the command field shows a button for the given action. For example, a field
        ''' with only ShowEditButton set is chosen for Edit but not for Delete.
        ''' </summary>
        Private Shared Function ShouldDisableField( _
            ByVal field As CommandField, _
            ByVal actionType As GridActionType) As Boolean

            Return (actionType = GridActionType.Delete AndAlso field.ShowDeleteButton) OrElse _
                   (actionType = GridActionType.Edit AndAlso field.ShowEditButton)
        End Function

        Private Shared Sub DisableGridAction( _
            ByVal row As GridViewRow, _
            ByVal actionType As GridActionType)

            Dim grid As GridView = GetGrid(row)
            Dim i As Integer = 0

            ' Cells and grid.Columns are matched by position through i, so cell i of the row is
            ' taken to hold column i's buttons; i advances for every column, command field or not.
            For Each field As DataControlField In grid.Columns
                If TypeOf field Is CommandField AndAlso _
                   ShouldDisableField(DirectCast(field, CommandField), actionType) Then

                    DisableCell(row.Cells(i), actionType)
                End If
                i += 1
            Next
        End Sub

        ''' <summary>
        ''' With a message, the edit and delete buttons are not disabled. They stay enabled and get
        ''' a click alert that cancels the postback.
        ''' </summary>
        Private Shared Sub DisableGridAction( _
            ByVal row As GridViewRow, _
            ByVal actionType As GridActionType, _
            ByVal alertMsg As String)

            Dim grid As GridView = GetGrid(row)

            If actionType = GridActionType.Delete Then
                AddCantDeleteAlert(DirectCast(grid.Page, PageBase), row, alertMsg)
            ElseIf actionType = GridActionType.Edit Then
                AddCantEditAlert(DirectCast(grid.Page, PageBase), row, alertMsg)
            Else
                DisableGridAction(row, actionType)
            End If
        End Sub


        Public Shared Sub DisableDelete(ByVal row As GridViewRow)
            DisableGridAction(row, GridActionType.Delete)
        End Sub

        ''' <summary>
        ''' Delete buttons stay clickable but show alertMsg, translated, and do not post back.
        ''' </summary>
        Public Shared Sub DisableDelete(ByVal row As GridViewRow, ByVal alertMsg As String)
            DisableGridAction(row, GridActionType.Delete, alertMsg)
        End Sub

        Public Shared Sub DisableEdit(ByVal row As GridViewRow)
            DisableGridAction(row, GridActionType.Edit)
        End Sub

        Public Shared Sub DisableEdit(ByVal row As GridViewRow, ByVal alertMsg As String)
            DisableGridAction(row, GridActionType.Edit, alertMsg)
        End Sub

        ''' <summary>
        ''' Only Edit and Delete exist, so the If in DisableCell treats every value other than
        ''' Delete as Edit.
        ''' </summary>
        Private Enum GridActionType As Integer
            Edit = 0
            Delete = 1
        End Enum

        Private Shared Function IsDeleteButton(ByVal control As Control) As Boolean
            If Not IsButton(control) Then
                Return False
            Else
                ' CommandName is lowered before the comparison, so "Delete" and "DELETE" both
                ' match.
                Return DirectCast(control, IButtonControl). _
                             CommandName. _
                             ToLower() = "delete"
            End If
        End Function

        Private Shared Function IsEditButton(ByVal control As Control) As Boolean
            If Not IsButton(control) Then
                Return False
            Else
                Return DirectCast(control, IButtonControl). _
                             CommandName. _
                             ToLower() = "edit"
            End If
        End Function

        ''' <summary>
        ''' Both types are required: WebControl supplies Attributes and Enabled, and IButtonControl
        ''' supplies CommandName.
        ''' </summary>
        Private Shared Function IsButton(ByVal control As Control) As Boolean
            If TypeOf control Is WebControl AndAlso _
               TypeOf control Is IButtonControl Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Shared Sub AddOnClickConfirmation(ByVal page As PageBase, ByVal control As Control)
            Dim confirmScript As String
            ' If the user cancels, the script returns false and the button's postback is stopped;
            ' if the user confirms, the normal click goes ahead. The prompt is translated, then
            ' escaped by JsHelper.ToJs.
            confirmScript = String.Format("if(!confirm({0})) return false;", _
                                          JsHelper.ToJs(page.Translator.Translate("Are you sure?")))
            SetOnClientClick(control, confirmScript)
        End Sub

        ''' <summary>
        ''' Sets the script that runs before the button posts back: an ImageButton's OnClientClick,
        ''' the onclick attribute of a link or push button.
        ''' </summary>
        Private Shared Sub SetOnClientClick(ByVal control As Control, ByVal script As String)
            If TypeOf control Is ImageButton Then
                DirectCast(control, ImageButton).OnClientClick = script
            Else
                ' Assigning the attribute replaces any earlier onclick script on the control.
                DirectCast(control, WebControl).Attributes("onclick") = script
            End If
        End Sub


        Public Shared Sub AddDeleteConfirmation(ByVal page As PageBase, ByVal row As GridViewRow)
            For Each cell As TableCell In row.Cells
                ' Every control of the cell is checked, as one field may show edit and delete.
                For Each button As Control In cell.Controls
                    If IsDeleteButton(button) Then
                        AddOnClickConfirmation(page, button)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Same scan as AddDeleteConfirmation, but the click shows msg and never posts back; called
        ''' after a confirmation on the same row, it replaces that confirmation.
        ''' </summary>
        Public Shared Sub AddCantDeleteAlert(ByVal page As PageBase, ByVal row As GridViewRow, ByVal msg As String)
            For Each cell As TableCell In row.Cells
                For Each button As Control In cell.Controls
                    If IsDeleteButton(button) Then
                        AddControlOnClickAlert(page, button, msg)
                    End If
                Next
            Next
        End Sub

        Public Shared Sub AddCantEditAlert(ByVal page As PageBase, ByVal row As GridViewRow, ByVal msg As String)
            For Each cell As TableCell In row.Cells
                For Each button As Control In cell.Controls
                    If IsEditButton(button) Then
                        AddControlOnClickAlert(page, button, msg)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Applies to every button in the row, whatever its CommandName.
        ''' </summary>
        Public Shared Sub AddOnClictAlert(ByVal page As PageBase, ByVal row As GridViewRow, ByVal msg As String)
            For Each cell As TableCell In row.Cells
                For Each button As Control In cell.Controls
                    If IsButton(button) Then
                        AddControlOnClickAlert(page, button, msg)
                    End If
                Next
            Next
        End Sub

        Private Shared Sub AddControlOnClickAlert(ByVal page As PageBase, ByVal control As Control, ByVal msg As String)
            Dim confirmScript As String
            ' msg is passed through the translator before escaping, so callers pass the
            ' untranslated text; the trailing return false always cancels the click.
            confirmScript = String.Format("alert({0}); return false;", JsHelper.ToJs(page.Translator.Translate(msg)))
            SetOnClientClick(control, confirmScript)
        End Sub


        Public Shared Function GetDataRowView(ByVal grid As GridView, ByVal gridRow As GridViewRow, ByVal view As System.Data.DataView) As System.Data.DataRowView
            ' Header, footer and other rows without a data index have a RowIndex of -1 and give
            ' Nothing.
            If gridRow Is Nothing OrElse gridRow.RowIndex < 0 Then
                Return Nothing
            End If

            Dim criteria As New Dictionary(Of String, Object)
            Dim dataKey As DataKey = grid.DataKeys(gridRow.RowIndex)

            ' Key values are paired with the table's primary-key columns by position, so the
            ' grid's DataKeyNames must list them in the same order. For example, key columns
            ' (OrderId, LineNo) with DataKey values (7, 2) give the criteria OrderId=7, LineNo=2.
            For i As Integer = 0 To view.Table.PrimaryKey.Length - 1
                criteria.Add(view.Table.PrimaryKey(i).ColumnName, dataKey(i))
            Next

            Return Util.DataHelper.FindRowView(view, criteria, False)

        End Function

        ''' <summary>
        ''' Ensures validation is performed when a button field of the grid is clicked.
        ''' </summary>
        ''' <param name="gridView">Grid to fix</param>
        Public Shared Sub FixButtonFields(ByVal gridView As GridView)
            Diag.Trace(gridView.ID)
            For Each column As DataControlField In gridView.Columns
                ' ButtonFieldBase covers both CommandField and ButtonField columns.
                If TypeOf column Is ButtonFieldBase Then
                    DirectCast(column, ButtonFieldBase).CausesValidation = True
                End If
            Next
        End Sub

    End Class

End Namespace
