' Links an action-panel button to a client-side callback and answers that callback on the server.
' RegisterScript splits Source into panel and button names, points the button's onclick at a
' callback whose argument is the button name plus ":nothing", and registers a script that updates
' the first Target control and the button label from the reply. DoRaiseCallback answers only
' callbacks whose control name matches the same part of Source. It updates or force-changes a
' field, signals idle, and returns either "memorize flag;button text" or the semicolon-joined
' DataFieldTarget values of the rows selected from DataViewTarget.
Imports EnterpriseClient.Metadata
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseASPClient.Controls
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace Core


    Public Class MemorizeCallbackLink
        Inherits CallbackLink

        ''' <summary>
        ''' Parsing example: Source "panel1:memo" gives control "panel1", item "memo" and event
        ''' "memo". A Source without a colon is used whole as the control name, with an empty item.
        ''' ":memo" has its colon at position 0, which fails the &gt; 0 test, so the whole string
        ''' becomes the name and the event is "_memo".
        ''' </summary>
        Public Overrides Sub RegisterScript(ByVal aPage As System.Web.UI.Page)
            Dim SourceControlName As String
            Dim SourceControlItem As String
            Dim SourceControlEvent As String
            Dim SeparatorPos As Integer
            Dim SourceControl As Control

            SourceControlName = Me.Source
            SourceControlItem = ""
            SourceControlEvent = Me.Source.Replace(":", "_")

            SeparatorPos = SourceControlName.IndexOf(":"c)

            If SeparatorPos > 0 Then
                SourceControlName = Me.Source.Substring(0, SeparatorPos)
                SourceControlItem = Me.Source.Substring(SeparatorPos + 1)
                SourceControlEvent = SourceControlItem
            End If

            SourceControl = GetControl(aPage, SourceControlName)

            Dim TargetControls As ArrayList
            TargetControls = GetControls(aPage, Me.Target)

            If Not SourceControl Is Nothing And TargetControls.Count > 0 Then

                Dim SourceControlItemControl As Control
                ' The source control is cast to ActionPanel, so a control of another type makes
                ' this cast throw.
                SourceControlItemControl = CType(SourceControl, ActionPanel).GetActionButton(SourceControlItem)

                ' Without the button there is nothing to answer: no script and no handler.
                If Not SourceControlItemControl Is Nothing Then
                    Dim CallbackFunctionCall As String
                    ' The callback argument is the event name followed by ":nothing".
                    ' DoRaiseCallback treats the value "nothing" as a request to force a change
                    ' rather than assign a value.
                    CallbackFunctionCall = aPage.ClientScript.GetCallbackEventReference(aPage, "'" & SourceControlEvent & ":' + 'nothing'", "memorize_callback_handler", "null")

                    If TypeOf (SourceControlItemControl) Is HtmlControls.HtmlControl Then
                        CType(SourceControlItemControl, HtmlControls.HtmlControl).Attributes("onclick") = "javascript:" & CallbackFunctionCall
                    ElseIf TypeOf (SourceControlItemControl) Is WebControl Then
                        CType(SourceControlItemControl, WebControl).Attributes("onclick") = "javascript:" & CallbackFunctionCall
                    End If

                    Dim TargetControl As Control
                    ' Only the first control matched by Target is used, and its ClientID is
                    ' written into the script.
                    TargetControl = CType(TargetControls.Item(0), Control)
                    ' The reply is split on ";". For example, "true;UnMemorize" ticks the checkbox
                    ' and sets the button's value to "UnMemorize", while any first part other than
                    ' "true" clears the checkbox.
                    Dim Script As String = "<script type=""text/javascript"">  function memorize_callback_handler(result, context) { var checkbox_el=document.getElementById('" & TargetControl.ClientID & "'); if(checkbox_el!=null)  if(result.split("";"")[0]=='true') document.getElementById('" & TargetControl.ClientID & "').checked = true; else document.getElementById('" & TargetControl.ClientID & "').checked = false; var button_el = document.getElementById('" & SourceControlItemControl.ClientID & "');  if(button_el!=null)  button_el.value=result.split("";"")[1];} </script>"
                    ' The block is registered under a fixed type and key, so a page gets a single
                    ' memorize_callback_handler even when several links register.
                    aPage.ClientScript.RegisterClientScriptBlock(GetType(System.String), "memorize_callback_handler", Script)
                End If
            End If

        End Sub

        Public Overrides Function DoRaiseCallback(ByVal container As Control, ByVal ds As DBDataSource, ByVal callback_control As String, ByVal callback_value As String, ByRef selectedData As IEnumerable, ByVal DataSourceViewSelectCallbackDelegate As DataSourceViewSelectCallback) As String

            Dim TargetControlString As String
            TargetControlString = Me.Source

            Dim SeparatorPos As Integer
            ' Splits Source the same way RegisterScript does, so the name compared here matches
            ' the event name sent by the client.
            SeparatorPos = TargetControlString.IndexOf(":"c)

            If SeparatorPos > 0 Then
                TargetControlString = Me.Source.Substring(SeparatorPos + 1)
            End If

            If TargetControlString = callback_control Then
                Dim DFSNotEmpty As Boolean
                DFSNotEmpty = Not Me.DataFieldSource Is Nothing AndAlso Me.DataFieldSource <> ""

                If DFSNotEmpty Then
                    Try
                        ' "nothing" force-changes the DataFieldSource column, and any other value
                        ' is assigned to it. If the assignment fails, the error is logged and the
                        ' field is set to DBNull.
                        If callback_value = "nothing" Then
                            ds.State.BusinessObject.ForceChange(ds.RowView.Row, Me.DataFieldSource)
                        Else
                            ds.RowView.Item(Me.DataFieldSource) = callback_value
                        End If

                    Catch ex As Exception
                        Diag.Dbg("invalid callback_value:" & ex.Message)
                        ds.RowView.Item(Me.DataFieldSource) = DBNull.Value
                    End Try

                Else
                    ' Without a DataFieldSource, the change is forced on the DataFieldTarget
                    ' column instead.
                    ds.State.BusinessObject.ForceChange(ds.RowView.Row, Me.DataFieldTarget)
                End If

                ASPIdleManager.SignalIdleState()

                If Me.DataViewTarget = "" Then
                    Dim ValueStr As String
                    ValueStr = ""
                    Dim ActionButtonText As String
                    ActionButtonText = ""
                    Dim MemorizeValue As Boolean
                    MemorizeValue = False


                    ' A DBNull Memorize value counts as "false", and ToLower turns "True" into
                    ' "true". The reply then reads, for example, "false;Memorize", with the label
                    ' text translated.
                    If ds.RowView.Item("Memorize") IsNot DBNull.Value Then
                        ValueStr = ds.RowView.Item("Memorize").ToString.ToLower()
                    Else
                        ValueStr = "false"
                    End If
                    If ValueStr = "true" Then
                        ActionButtonText = CType(container.Page, PageBase).Translator.Translate("UnMemorize")
                    Else
                        ActionButtonText = CType(container.Page, PageBase).Translator.Translate("Memorize")
                    End If

                    Return ValueStr & ";" & ActionButtonText
                Else
                    Dim DSBase As IDataSource = ds
                    Dim dsView As DataSourceView
                    dsView = DSBase.GetView(Me.DataViewTarget)
                    ' The loop below reads selectedData after this select, not a return value.
                    dsView.Select(New DataSourceSelectArguments, DataSourceViewSelectCallbackDelegate)

                    Dim callback_result As String
                    callback_result = ""
                    Dim first As Boolean
                    first = True

                    ' Joins the values with ";", so rows "a" and "b" give "a;b", and no rows give
                    ' an empty string.
                    For Each drv As DataRowView In selectedData
                        Dim rowresult As String
                        rowresult = drv(Me.DataFieldTarget).ToString
                        If Not first Then callback_result = callback_result & ";"

                        callback_result = callback_result & rowresult
                        first = False
                    Next

                    Return callback_result
                End If

            Else
                Return Nothing
            End If

        End Function


    End Class

End Namespace
