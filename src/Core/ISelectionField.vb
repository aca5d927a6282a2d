' Contract for grid fields that can select a cell and report whether it is selected.
Imports System.Web.UI.WebControls

Namespace Core
	Public Interface ISelectionField
		Sub [Select](ByVal cell As DataControlFieldCell)
		Function IsSelected(ByVal cell As DataControlFieldCell) As Boolean
	End Interface
End Namespace
