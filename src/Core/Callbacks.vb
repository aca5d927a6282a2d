' Links a source control to target controls so that a change on the source goes to the server as a
' client callback and the reply fills the targets. RegisterScript runs while the page is built: it
' finds the source and targets by ID, attaches an onchange or onclick call that carries the
' callback name and value, and registers a script function that spreads the ';'-joined reply over
' the targets. DoRaiseCallback runs on the callback. When the name matches this link, it writes
' the value into the data row and returns either target fields of that row or values from rows of
' a target view, joined by ';'. With ConfigSettings.NoCallbacks set, sources post back instead and
' DoRaiseCallback returns an empty string.
Option Strict On

Imports System.Web.UI
Imports EnterpriseCommon
Imports EnterpriseASPClient.Controls
Imports EnterpriseCommon.Configuration
Imports System.Web.UI.WebControls

Namespace Core

	''' <summary>
	''' ExpandableObjectConverter lets the designer edit a link's fields in place; the setters of
	''' designer-visible fields tell the hosting control so the design surface can refresh.
	''' </summary>
	<System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
	Public Class CallbackLink

		Private m_Source As String = ""
		Private m_DataFieldTarget As String = ""
		Private m_DataViewTarget As String = ""
		Private m_DataViewSource As String = ""
		Private m_DataFieldSource As String = ""
		Private m_Target As String = ""
		Private m_Control As ClientCallbackControl
		''' <summary>
		''' Unlike the other strings, these two start as Nothing, which GetValueMember and
		''' GetDisplayMember treat as unset.
		''' </summary>
		Private m_DisplayMemberTarget As String
		Private m_ValueMemberTarget As String

		Public Sub New()
		End Sub

		''' <summary>
		''' Fields are set directly, so construction does not call NotifyDesigner, and both member
		''' targets stay Nothing.
		''' </summary>
		Public Sub New(ByVal source As String, ByVal field_tgt As String, ByVal view_tgt As String, _
								ByVal view_src As String, ByVal field_src As String, _
								ByVal target As String, ByVal control As ClientCallbackControl)
			m_Source = source
			m_DataFieldTarget = field_tgt
			m_DataViewTarget = view_tgt
			m_DataViewSource = view_src
			m_DataFieldSource = field_src
			m_Target = target
			m_Control = control
		End Sub

		<System.ComponentModel.Browsable(False)> _
		Friend Property HostingControl() As ClientCallbackControl
			Get
				Return m_Control
			End Get
			Set(ByVal Value As ClientCallbackControl)
				m_Control = Value
			End Set
		End Property

		<System.ComponentModel.Browsable(False)> _
		Public Property Target() As String
			Get
				Return m_Target
			End Get
			Set(ByVal Value As String)
				m_Target = Value
			End Set
		End Property

		Public Property Source() As String
			Get
				Return m_Source
			End Get
			Set(ByVal Value As String)
				m_Source = Value
				NotifyDesigner()
			End Set
		End Property

		Public Property DataFieldSource() As String
			Get
				Return m_DataFieldSource
			End Get
			Set(ByVal Value As String)
				m_DataFieldSource = Value
				NotifyDesigner()
			End Set
		End Property

		Public Property DataFieldTarget() As String
			Get
				Return m_DataFieldTarget
			End Get
			Set(ByVal Value As String)
				m_DataFieldTarget = Value
				NotifyDesigner()
			End Set
		End Property

		Public Property DataViewTarget() As String
			Get
				Return m_DataViewTarget
			End Get
			Set(ByVal Value As String)
				m_DataViewTarget = Value
				NotifyDesigner()
			End Set
		End Property

		Public Property DataViewSource() As String
			Get
				Return m_DataViewSource
			End Get
			Set(ByVal Value As String)
				m_DataViewSource = Value
				NotifyDesigner()
			End Set
		End Property

		Public Property ValueMemberTarget() As String
			Get
				Return m_ValueMemberTarget
			End Get
			Set(ByVal Value As String)
				m_ValueMemberTarget = Value
				NotifyDesigner()
			End Set
		End Property

		Public Property DisplayMemberTarget() As String
			Get
				Return m_DisplayMemberTarget
			End Get
			Set(ByVal Value As String)
				m_DisplayMemberTarget = Value
				NotifyDesigner()
			End Set
		End Property

		''' <summary>
		''' Falls back from ValueMemberTarget to DisplayMemberTarget to DataFieldTarget. Only
		''' Nothing counts as unset, so an empty string is returned as it is.
		''' </summary>
		Private Function GetValueMember() As String
			If m_ValueMemberTarget Is Nothing Then
				If m_DisplayMemberTarget Is Nothing Then
					Return m_DataFieldTarget
				Else
					Return m_DisplayMemberTarget
				End If
			Else
				Return m_ValueMemberTarget
			End If
		End Function

		''' <summary>
		''' With DisplayMemberTarget unset it follows the value-member chain, so both resolve to the
		''' same column.
		''' </summary>
		Private Function GetDisplayMember() As String
			If m_DisplayMemberTarget Is Nothing Then
				Return GetValueMember()
			Else
				Return m_DisplayMemberTarget
			End If
		End Function

		Private Sub NotifyDesigner()
			If Not m_Control Is Nothing Then
				m_Control.NotifyDesigner()
			End If
		End Sub

		''' <summary>
		''' Depth-first: each control is checked before its children, and an earlier sibling's whole
		''' subtree before later siblings, so the first match in that order wins across naming
		''' containers.
		''' </summary>
		Protected Function GetControl(ByVal container As Web.UI.Control, ByVal id As String) As Web.UI.Control

			For Each ctrl As Web.UI.Control In container.Controls
				If ctrl.ID = id Then Return ctrl
				Dim subctrl As Web.UI.Control = GetControl(ctrl, id)
				If Not subctrl Is Nothing Then Return subctrl
			Next
			Return Nothing
		End Function

		''' <summary>
		''' IDs are split on ';' and unfound ones are dropped, so the result holds only the found
		''' controls, in Target order.
		''' </summary>
		Protected Function GetControls(ByVal container As Web.UI.Control, ByVal ids As String) As ArrayList
			Dim result As New ArrayList

			For Each id As String In ids.Split(";"c)
				Dim c As Web.UI.Control = GetControl(container, id)
				If Not c Is Nothing Then
					result.Add(c)
				End If
			Next

			Return result
		End Function

		''' <summary>
		''' Source is either a control ID or "control:column". With a colon, the part before it
		''' names the control, and the part after it is both the callback name and, for an
		''' ActionPanel, the button. Example: "panel1:Save" finds panel1 and uses callback name
		''' Save.
		''' </summary>
		Public Overridable Sub RegisterScript(ByVal aPage As System.Web.UI.Page)
			Dim source_name As String = Source
			Dim target_column As String = ""
			Dim callback_name As String = Source.Replace(":", "_")
			Dim pos As Integer = source_name.IndexOf(":"c)

			If pos > 0 Then
				source_name = Source.Substring(0, pos)
				target_column = Source.Substring(pos + 1)
				callback_name = target_column
			End If

			' find control
			Dim source_ctrl As Web.UI.Control = Me.GetControl(aPage, source_name)

			' In no-callback mode only AutoPostBack is set, so a change posts the whole page, and
			' no targets or scripts are looked up.
			If ConfigSettings.NoCallbacks Then
				If TypeOf source_ctrl Is Web.UI.WebControls.TextBox Then
					CType(source_ctrl, Web.UI.WebControls.TextBox).AutoPostBack = True
				ElseIf TypeOf source_ctrl Is Web.UI.WebControls.ListControl Then
					CType(source_ctrl, Web.UI.WebControls.ListControl).AutoPostBack = True
				ElseIf TypeOf source_ctrl Is Web.UI.WebControls.CheckBox Then
					CType(source_ctrl, Web.UI.WebControls.CheckBox).AutoPostBack = True
				End If
			Else
				' find targets
				Dim targets As ArrayList = Me.GetControls(aPage, Target)

				' generate js code
				If Not source_ctrl Is Nothing And targets.Count > 0 Then
					' register event handler on source control
					If source_ctrl.GetType Is GetType(Web.UI.WebControls.DropDownList) Then
						' Types are compared exactly, so subclasses of these controls get no
						' handler. The client sends the callback name, a colon and the field
						' value, and the reply goes to the name_callback_handler function
						' registered below.
						With CType(source_ctrl, Web.UI.WebControls.DropDownList)
							Dim sub_handler As String = aPage.ClientScript.GetCallbackEventReference(aPage, "'" & callback_name & ":' + this.value", callback_name & "_callback_handler", "null")
							.Attributes("onchange") = "javascript:" & sub_handler
						End With
					ElseIf source_ctrl.GetType Is GetType(Web.UI.WebControls.TextBox) Then
						With CType(source_ctrl, Web.UI.WebControls.TextBox)
							Dim sub_handler As String = aPage.ClientScript.GetCallbackEventReference(aPage, "'" & callback_name & ":' + this.value", callback_name & "_callback_handler", "null")
							.Attributes("onchange") = "javascript:" & sub_handler
						End With
					ElseIf source_ctrl.GetType Is GetType(Web.UI.WebControls.CheckBox) Then
						With CType(source_ctrl, Web.UI.WebControls.CheckBox)
							' ASP.NET renders this onchange on the box's wrapping span, so the box
							' is found by its id and its checked state ("true" or "false") is sent.
							Dim sub_handler As String = aPage.ClientScript.GetCallbackEventReference(aPage, "'" & callback_name & ":' + document.getElementById('" & .ClientID & "').checked", callback_name & "_callback_handler", "null")
							.Attributes("onchange") = "javascript:" & sub_handler
						End With
						' check for control in actionpanel
					ElseIf source_ctrl.GetType Is GetType(EnterpriseASPClient.Controls.ActionPanel) Then
						' The column part of Source picks the button. Its click sends the fixed
						' value 'nothing', which DoRaiseCallback treats as a forced row change.
						Dim ctrl As Web.UI.Control = CType(source_ctrl, EnterpriseASPClient.Controls.ActionPanel).GetActionButton(target_column)

						If Not ctrl Is Nothing Then
							Dim sub_handler As String = aPage.ClientScript.GetCallbackEventReference(aPage, "'" & callback_name & ":' + 'nothing'", callback_name & "_callback_handler", "null")

							If TypeOf ctrl Is HtmlControls.HtmlControl Then
								CType(ctrl, HtmlControls.HtmlControl).Attributes("onclick") = "javascript:" & sub_handler
							ElseIf TypeOf ctrl Is WebControls.WebControl Then
								CType(ctrl, WebControls.WebControl).Attributes("onclick") = "javascript:" & sub_handler
							End If
						End If
					End If

					' register client script block on page to update target control
					Dim first_target As Web.UI.Control = CType(targets(0), Web.UI.Control)

					' A drop-down first target takes the whole reply as its item list through
					' populateCombo, and further targets are ignored; otherwise target i gets item
					' i of the split reply.
					If first_target.GetType Is GetType(Web.UI.WebControls.DropDownList) Then
						aPage.ClientScript.RegisterClientScriptBlock(GetType(String), callback_name & "_callback_handler", _
							System.String.Format("<script type=""text/javascript""> function {0}_callback_handler(result, context) {{ populateCombo(document.getElementById('{1}'), result.split("";"")); }}</script>", callback_name, first_target.ClientID))
					Else
						Dim sub_handler As String = "<script type=""text/javascript""> function " & callback_name & "_callback_handler(result, context) { "

						For i As Integer = 0 To targets.Count - 1
							Dim target_ctrl As Web.UI.Control = CType(targets(i), Web.UI.Control)

							If target_ctrl.GetType Is GetType(Web.UI.WebControls.Label) Then
								' Label text passes through escapeHTML because it is set as
								' innerHTML; text boxes take the raw item, and check boxes are
								' checked only for 'true'. Other target types get no line but
								' still use up an index.
								sub_handler += "  document.getElementById('" & target_ctrl.ClientID & "').innerHTML = escapeHTML(result.split("";"")[" & i.ToString & "]); "

							ElseIf target_ctrl.GetType Is GetType(Web.UI.WebControls.TextBox) Then
								sub_handler += "  document.getElementById('" & target_ctrl.ClientID & "').value = result.split("";"")[" & i.ToString & "]; "
							ElseIf target_ctrl.GetType Is GetType(Web.UI.WebControls.CheckBox) Then
								sub_handler += " if(result.split("";"")[" & i.ToString & "]=='true') document.getElementById('" & target_ctrl.ClientID & "').checked = true; else document.getElementById('" & target_ctrl.ClientID & "').checked = false;"
							End If
						Next i

						' ClientScriptManager ignores a second block with the same type and key,
						' so only the first handler for a callback name is emitted.
						aPage.ClientScript.RegisterClientScriptBlock(GetType(String), callback_name & "_callback_handler", _
							sub_handler & "} </script>")
					End If
				End If
			End If
		End Sub

		' Note: if source control has no ":" in it, then we need to assume correct context.
		Public Overridable Function DoRaiseCallback(ByVal container As Web.UI.Control, ByVal ds As DBDataSource, _
				ByVal callback_control As String, _
				ByVal callback_value As String, _
				ByRef selectedData As System.Collections.IEnumerable, _
				ByVal DataSourceViewSelectCallbackDelegate As DataSourceViewSelectCallback) As String

			If ConfigSettings.NoCallbacks Then
				Return ""
			End If

			Dim closing_segment As String = Me.Source
			Dim pos As Integer = closing_segment.IndexOf(":"c)

			If pos > 0 Then
				closing_segment = Me.Source.Substring(pos + 1)
			End If

			' Only a link whose closing segment equals the sent control name handles the call;
			' others return Nothing, unlike the empty string of no-callback mode.
			If closing_segment = callback_control Then
				' found link, set value in datasource
				Dim row As DataRowView = ds.RowView
				Dim dv As DataView = ds.DataView

				If Me.DataViewSource <> ds.DataView.Table.TableName Then
					' if link refers to a dataview that is not 
					' currently selected on the openform managed
					' by ds then use the closing_segment control to 
					' dynamically find the parent datasource for 
					' this dataview
					Dim ctrl As Web.UI.Control = GetControl(container.Page, closing_segment)

					' Only a control two levels under a GridViewRow switches the view and row. The
					' view is fetched for the current row, and the row is located in the GridView
					' two levels above that GridViewRow.
					If Not ctrl Is Nothing AndAlso _
							Not ctrl.Parent Is Nothing AndAlso _
							Not ctrl.Parent.Parent Is Nothing AndAlso _
							TypeOf ctrl.Parent.Parent Is System.Web.UI.WebControls.GridViewRow Then

						dv = ds.State.BusinessObject.GetDataView(ds.RowView.Row, Me.DataViewSource)
						Dim rowctl As System.Web.UI.WebControls.GridViewRow = CType(ctrl.Parent.Parent, System.Web.UI.WebControls.GridViewRow)
						row = GridHelper.GetDataRowView(CType(rowctl.Parent.Parent, System.Web.UI.WebControls.GridView), rowctl, dv)
					End If
				End If

				' With a source field, the value is written into the row, and any exception is
				' logged and DBNull stored instead. Without one, only a change on DataFieldTarget
				' is forced.
				If Not Me.DataFieldSource Is Nothing AndAlso Me.DataFieldSource <> "" Then
					Try
						If callback_value = "nothing" Then
							' item was clicked: force row change
							ds.State.BusinessObject.ForceChange(row.Row, Me.DataFieldSource)
						Else
							row(Me.DataFieldSource) = callback_value
						End If
					Catch ex As Exception
						EnterpriseCommon.Diagnostics.Diag.Dbg("invalid callback_value:" & ex.Message)
						row(Me.DataFieldSource) = System.DBNull.Value
					End Try
				Else
					ds.State.BusinessObject.ForceChange(row.Row, Me.DataFieldTarget)
				End If

				ASPIdleManager.SignalIdleState()
				' In VB a Nothing string also equals "", so an unset DataViewTarget returns fields
				' of the current row.
				If DataViewTarget = "" Then
					Dim data As String = ""

					' Builds the target field values joined by ';' in DataFieldTarget order.
					' Booleans of the row written above become "true" or "false", which the client
					' checkbox code compares against 'true'. Decimals use the "n" format of the current culture, for
					' example 1234.5 becomes "1,234.50" in en-US.
					For Each fld As String In Me.DataFieldTarget.Split(";"c)
						If data.Length > 0 Then
							data += ";"
						End If
						If TypeOf row.Item(fld) Is Boolean Then
							data += row(fld).ToString.ToLower
						ElseIf row.Row.Table.Columns(fld).DataType Is GetType(Decimal) Then
							data += String.Format("{0:n}", row.Item(fld))
						Else
							data += row(fld).ToString
						End If
					Next fld

					Return data

				Else

					' get target DBDataControl
					Dim bound_control As IDataSource = CType(ds, IDataSource)
					' ds must implement IDataSource, or the CType throws.
					Dim bound_view As DataSourceView = bound_control.GetView(Me.DataViewTarget)

					' get data
					bound_view.Select(New DataSourceSelectArguments(), DataSourceViewSelectCallbackDelegate)

					' selectedData is read after Select. The ValueMember column of each row is joined by
					' ';', for example "A;B". With no rows the result is "".
					Dim result As String = ""
					Dim first As Boolean = True
					For Each dvrow As DataRowView In selectedData
						Dim item As String = dvrow.Item(GetValueMember).ToString
						If Not first Then
							result += ";"
						End If
						result += item
						first = False
					Next
					Return result
				End If

			Else
				Return Nothing
			End If
		End Function

	End Class

	''' <summary>
	''' Typed list of links over InnerList; writing through InnerList bypasses CollectionBase's
	''' OnInsert and OnSet hooks.
	''' </summary>
	Public Class CallbackLinkCollection
		Inherits System.Collections.CollectionBase

		Public Sub Add(ByVal link As CallbackLink)
			InnerList.Add(link)
		End Sub

		Public Sub AddAt(ByVal index As Integer, ByVal link As CallbackLink)
			InnerList.Insert(index, link)
		End Sub

		Default Public Property Item(ByVal index As Integer) As CallbackLink
			Get
				Return CType(InnerList(index), CallbackLink)
			End Get
			Set(ByVal Value As CallbackLink)
				InnerList(index) = Value
			End Set
		End Property

		''' <summary>
		''' Each copy shares the same HostingControl, and keeps ValueMemberTarget and
		''' DisplayMemberTarget.
		''' </summary>
		Public Function Clone() As CallbackLinkCollection

			Dim result As New CallbackLinkCollection

			For Each link As CallbackLink In Me
				' The constructor copies without calling NotifyDesigner, but the two member-target
				' setters below do, through the shared HostingControl.
				Dim newlink As New CallbackLink(link.Source, link.DataFieldTarget, link.DataViewTarget, link.DataViewSource, link.DataFieldSource, link.Target, link.HostingControl)
				newlink.ValueMemberTarget = link.ValueMemberTarget
				newlink.DisplayMemberTarget = link.DisplayMemberTarget
				result.Add(newlink)
			Next
			Return result

		End Function

	End Class

End Namespace
