' Adds a grid column that puts a checkbox in each data cell and lets other code read or set that
' checkbox through ISelectionField. InitializeCell creates the checkbox, and IsSelected and Select
' later look for it as the first control of the same cell, so they rely on it staying first.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports EnterpriseASPClient.Core

Namespace Controls

    <ToolboxData("<{0}:ChildLinkField runat=""server""/>")> _
    Public Class SelectionField
        Inherits DataControlField
        Implements ISelectionField

        Protected Overrides Function CreateField() As System.Web.UI.WebControls.DataControlField
            Return New SelectionField
        End Function

        Public Overrides Function Initialize(ByVal sortingEnabled As Boolean, ByVal control As System.Web.UI.Control) As Boolean
            MyBase.Initialize(sortingEnabled, control)
            Return False
        End Function

        Public Overrides Sub InitializeCell(ByVal cell As System.Web.UI.WebControls.DataControlFieldCell, ByVal cellType As System.Web.UI.WebControls.DataControlCellType, ByVal rowState As System.Web.UI.WebControls.DataControlRowState, ByVal rowIndex As Integer)
            MyBase.InitializeCell(cell, cellType, rowState, rowIndex)

            If cellType = DataControlCellType.DataCell Then
                ' rowState is a flag set, so the And test skips any row whose state includes
                ' Insert, even when it is combined with other flags; a hidden field gets no
                ' checkbox at all.
                If Me.Visible AndAlso ((rowState And DataControlRowState.Insert) = 0) Then
                    cell.Controls.Add(New CheckBox)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The empty body replaces the base check, so the base implementation is never run for this
        ''' field.
        ''' </summary>
        Public Overrides Sub ValidateSupportsCallback()
            'Do nothing
        End Sub

        ''' <summary>
        ''' A cell whose first control is not a checkbox falls through the empty Else and returns
        ''' False, the Boolean default.
        ''' </summary>
        Public Function IsSelected(ByVal cell As DataControlFieldCell) As Boolean Implements ISelectionField.IsSelected
            If cell.Controls.Count > 0 AndAlso TypeOf (cell.Controls(0)) Is CheckBox Then
                Return CType(cell.Controls(0), CheckBox).Checked
            Else
            End If
        End Function

        Public Sub [Select](ByVal cell As DataControlFieldCell) Implements ISelectionField.Select
            If cell.Controls.Count > 0 AndAlso TypeOf (cell.Controls(0)) Is CheckBox Then
                CType(cell.Controls(0), CheckBox).Checked = True
            End If
        End Sub

    End Class

End Namespace
