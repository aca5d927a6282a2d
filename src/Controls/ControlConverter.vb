' Supplies design-time drop-down lists of control IDs and looks up controls by ID at run time. The
' converter walks the components of the designer's container and keeps the IDs of those that
' CheckControlType accepts. It offers them sorted, as suggestions the user may still type over,
' and the subclasses narrow the accepted type to GridView or SearchPanel. ControlFinder resolves
' an ID from an owner control by trying the page's naming container, then the owner's naming
' container, then the owner's parent, and casts the hit for the grid, search-panel and data-source
' lookups.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Web.UI

Namespace Controls

	Public Class ControlConverter
		Inherits StringConverter

		''' <summary>
		''' Filter that GetValues applies to each control that has an ID; the base accepts any
		''' Control, and subclasses override it with a narrower type test.
		''' </summary>
		Public Overridable Function CheckControlType(ByVal ctrl As Object) As Boolean
			Return TypeOf (ctrl) Is Control
		End Function

		''' <summary>
		''' Returns the qualifying IDs sorted with the default comparer; an empty container or no
		''' matches gives an empty array, not Nothing.
		''' </summary>
		Private Function GetValues(ByVal container As IContainer) As Object()
			Dim idList As New ArrayList
			Dim ctrllist As IEnumerator = container.Components.GetEnumerator()
			Try
				Do While ctrllist.MoveNext()
					Dim component As IComponent = CType(ctrllist.Current, IComponent)
					Dim ctrl As Control = TryCast(component, Control)
					' Components that are not controls, or have no ID, cannot be referenced by ID, so
					' they are skipped.
					If ctrl Is Nothing OrElse ctrl.ID Is Nothing OrElse ctrl.ID.Length = 0 Then
						Continue Do
					End If

					If CheckControlType(ctrl) Then
						idList.Add(String.Copy(ctrl.ID))
					End If
				Loop
			Finally

				' The enumerator is disposed only when it implements IDisposable, and this runs
				' even if a cast or CheckControlType throws.
				If TypeOf (ctrllist) Is IDisposable Then
					CType(ctrllist, IDisposable).Dispose()
				End If
			End Try

			idList.Sort()
			Return idList.ToArray()
		End Function

		''' <summary>
		''' Without a designer context or container it returns Nothing, so no list is offered;
		''' otherwise it wraps the sorted IDs, which may be empty.
		''' </summary>
		Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As TypeConverter.StandardValuesCollection
			If Not context Is Nothing AndAlso Not context.Container Is Nothing Then
				Dim objects() As Object = GetValues(context.Container)
				If Not objects Is Nothing Then
					Return New StandardValuesCollection(objects)
				End If
			End If
			Return Nothing
		End Function


		''' <summary>
		''' False lets the property grid accept typed values that are not in the list.
		''' </summary>
		Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
			Return False
		End Function

		Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
			Return True
		End Function

	End Class

	Public Class GridViewConverter
		Inherits ControlConverter

		Public Overrides Function CheckControlType(ByVal ctrl As Object) As Boolean
			Return TypeOf (ctrl) Is WebControls.GridView
		End Function

	End Class

	Public Class SearchPanelConverter
		Inherits ControlConverter

		Public Overrides Function CheckControlType(ByVal ctrl As Object) As Boolean
			Return TypeOf (ctrl) Is SearchPanel
		End Function

	End Class

	''' <summary>
	''' Stores an owner control so the instance methods can call the shared lookups without passing
	''' the owner each time.
	''' </summary>
	Public Class ControlFinder
		Inherits Object

		Private m_Owner As System.Web.UI.Control

		Public Sub New(ByVal Owner As System.Web.UI.Control)
			m_Owner = Owner
		End Sub

		''' <summary>
		''' Returns Nothing for a null or empty ID, or when the owner has no Page. Otherwise each
		''' scope is tried in turn and the first hit stops the search, so a match in the page's
		''' naming container wins over a closer control with the same ID.
		''' </summary>
		Shared Function FindControl(ByVal Owner As System.Web.UI.Control, ByVal ID As String) As System.Web.UI.Control

			If ID Is Nothing OrElse ID = "" Then
				Return Nothing
			End If

			If Owner Is Nothing OrElse Owner.Page Is Nothing Then
				' can not find control
				Return Nothing
			End If

			Dim result As Web.UI.Control = Nothing

			If Not Owner.Page.NamingContainer Is Nothing Then
				result = Owner.Page.NamingContainer.FindControl(ID)
			End If

			If result Is Nothing AndAlso Not Owner.NamingContainer Is Nothing Then
				result = Owner.NamingContainer.FindControl(ID)
			End If
			If result Is Nothing AndAlso Not Owner.Parent Is Nothing Then
				result = Owner.Parent.FindControl(ID)
			End If

			Return result
		End Function

		Shared Function FindGridView(ByVal Owner As System.Web.UI.Control, ByVal ID As String) As System.Web.UI.WebControls.GridView

			Dim result As Web.UI.Control = FindControl(Owner, ID)

			If result Is Nothing Then
				Return Nothing
			Else
				' CType throws InvalidCastException when the found control is not a GridView,
				' instead of returning Nothing.
				Return CType(result, System.Web.UI.WebControls.GridView)
			End If
		End Function

		Shared Function FindSearchPanel(ByVal Owner As System.Web.UI.Control, ByVal ID As String) As SearchPanel

			Dim result As Web.UI.Control = FindControl(Owner, ID)

			If result Is Nothing Then
				Return Nothing
			Else
				Return CType(result, SearchPanel)
			End If
		End Function

		''' <summary>
		''' With no DataSourceID, the ID comes from the grid, which must also have a non-null
		''' DataMember or Nothing is returned. A supplied DataSourceID skips the grid, so GridViewID
		''' is then unused.
		''' </summary>
		Shared Function FindGridViewDataSource(ByVal Owner As System.Web.UI.Control, ByVal GridViewID As String, Optional ByVal DataSourceID As String = Nothing) As EnterpriseASPClient.Core.DBDataSource
			If DataSourceID Is Nothing Then
				Dim gv As System.Web.UI.WebControls.GridView = FindGridView(Owner, GridViewID)
				If gv Is Nothing OrElse gv.DataSourceID Is Nothing OrElse gv.DataMember Is Nothing Then
					Return Nothing
				End If
				DataSourceID = gv.DataSourceID
			End If

			Dim result As Web.UI.Control = FindControl(Owner, DataSourceID)

			If result Is Nothing Then
				Return Nothing
			Else
				Return CType(result, EnterpriseASPClient.Core.DBDataSource)
			End If
		End Function

		Function Find(ByVal ID As String) As System.Web.UI.Control
			Return FindControl(m_Owner, ID)
		End Function

		Function FindGridView(ByVal ID As String) As System.Web.UI.WebControls.GridView
			Return FindGridView(m_Owner, ID)
		End Function

		Function FindGridViewDataSource(ByVal GridViewID As String, Optional ByVal DataSourceID As String = Nothing) As EnterpriseASPClient.Core.DBDataSource
			Return FindGridViewDataSource(m_Owner, GridViewID, DataSourceID)
		End Function

		Function FindSearchPanel(ByVal ID As String) As SearchPanel
			Return FindSearchPanel(m_Owner, ID)
		End Function
	End Class

End Namespace
