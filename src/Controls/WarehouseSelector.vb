' Edits a warehouse and bin pair on the current row of the page's data source through two
' drop-down lists, a hidden text field, a hidden value field and a popup button. Render reads both
' IDs from the row, selects each list's options through a data source view whose callback parks
' the rows in m_Data, and writes the markup. On postback DoLoadPostData compares each posted field
' with the row, writes any difference back and calls ASPIdleManager.SignalIdleState after each
' write, showing stored procedure failures as page alerts. Text and Value survive between requests
' through the view state overrides.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Specialized
Imports EnterpriseASPClient.Core

Namespace Controls

    <DefaultProperty("Text"), ToolboxData("<{0}:warehouseselector runat=server></{0}:warehouseselector>")> _
     <DefaultBindingProperty("Text")> _
    Public Class WarehouseSelector
        Inherits PopupControl

        ''' <summary>
        ''' Set only by DataSourceViewSelectCallback and read in the loop right after each Select,
        ''' so it holds the warehouse rows and then the bin rows in turn.
        ''' </summary>
        Private m_Data As IEnumerable
        Private m_currentWarehouse, m_currentWarehouseBin As String
        ''' <summary>
        ''' Column names on the data source row that hold the chosen warehouse and bin.
        ''' </summary>
        Private m_WarehouseFieldName As String = "WarehouseID"
        Private m_WarehouseBinFieldName As String = "WarehouseBinID"
        ''' <summary>
        ''' Data member names; Render appends them to the row's table name with a dot to get the
        ''' views that supply each list's options.
        ''' </summary>
        Private m_WarehouseBinDataMember As String = "WarehouseBins_Via_WarehouseBinID"
        Private m_WarehouseDataMember As String = "Warehouses_Via_WarehouseID"

        Public Property WarehouseFieldName() As String
            Get
                Return m_WarehouseFieldName
            End Get
            Set(ByVal Value As String)
                m_WarehouseFieldName = Value
            End Set
        End Property

        Public Property WarehouseBinFieldName() As String
            Get
                Return m_WarehouseBinFieldName
            End Get
            Set(ByVal Value As String)
                m_WarehouseBinFieldName = Value
            End Set
        End Property

        Public Property WarehouseBinDataMember() As String
            Get
                Return m_WarehouseBinDataMember
            End Get
            Set(ByVal Value As String)
                m_WarehouseBinDataMember = Value
            End Set
        End Property

        Public Property WarehouseDataMember() As String
            Get
                Return m_WarehouseDataMember
            End Get
            Set(ByVal Value As String)
                m_WarehouseDataMember = Value
            End Set
        End Property

        ''' <summary>
        ''' The options loops in Render depend on this having run by the time Select returns.
        ''' </summary>
        Protected Sub DataSourceViewSelectCallback(ByVal data As IEnumerable)
            m_Data = data
        End Sub

        Protected Overrides Function DoLoadPostData(ByVal PostDataKey As String, _
            ByVal Values As System.Collections.Specialized.NameValueCollection) _
            As Boolean

            ' Reads and writes go to the current RowView of the data source that
            ' GetDataSource(Nothing, Nothing) returns, the same one Render and GetItemID use.
            Dim ds As DBDataSource = CType(Me.Page, PageBase).GetDataSource(Nothing, Nothing)
            Dim hasChanged As Boolean
            m_currentWarehouse = ds.RowView(m_WarehouseFieldName).ToString()
            m_currentWarehouseBin = ds.RowView(m_WarehouseBinFieldName).ToString()
            ' Each posted key is UniqueID plus a suffix matching the names Render gave the
            ' elements. A key absent from the post reads as Nothing, which VB's string compare
            ' treats as empty, so a non-empty row value then counts as changed and is replaced.
            If m_currentWarehouse <> Values(Me.UniqueID & "-Warehouse") Then
                m_currentWarehouse = Values(Me.UniqueID & "-Warehouse")
                ds.RowView(m_WarehouseFieldName) = m_currentWarehouse
                Try
                    ' A StoredProcedureException here becomes an alert and processing continues,
                    ' so hasChanged is still set and later fields are still compared.
                    ASPIdleManager.SignalIdleState()
                Catch ex As EnterpriseCommon.Core.StoredProcedureException
                    OnLoadActions.Alert(Me.Page, New EnterpriseClient.Core.ClientError(ex).Message)
                End Try
                hasChanged = True
            End If

            If m_currentWarehouseBin <> Values(Me.UniqueID & "-WarehouseBin") Then
                m_currentWarehouseBin = Values(Me.UniqueID & "-WarehouseBin")
                ds.RowView(m_WarehouseBinFieldName) = m_currentWarehouseBin
                Try
                    ASPIdleManager.SignalIdleState()

                Catch ex As EnterpriseCommon.Core.StoredProcedureException
                    OnLoadActions.Alert(Me.Page, New EnterpriseClient.Core.ClientError(ex).Message)
                End Try
                hasChanged = True
            End If

            ' The text field is compared and stored only on the control, not written to the row.
            If Me.Text <> Values(Me.UniqueID) Then
                Me.Text = Values(Me.UniqueID)
                hasChanged = True
            End If
            ' The value field is checked last, so when it changes its warehouse and bin overwrite
            ' whatever the two lists posted above.
            If Me.Value <> Values(Me.UniqueID & "-value") Then
                Me.Value = Values(Me.UniqueID & "-value")
                ' The value must be "warehouse<TAB>bin", e.g. "WH1" & ControlChars.Tab & "B07"
                ' splits into "WH1" and "B07". Without a tab the array has one element and index 1
                ' throws.
                Dim WHWarehouseBinID() As String = Me.Value.Split(ControlChars.Tab)
                Dim Warehouse As String = WHWarehouseBinID(0)
                Dim WarehouseBinID As String = WHWarehouseBinID(1)

                ds.RowView(m_WarehouseFieldName) = Warehouse
                ds.RowView(m_WarehouseBinFieldName) = WarehouseBinID

                Try
                    ASPIdleManager.SignalIdleState()

                Catch ex As EnterpriseCommon.Core.StoredProcedureException
                    OnLoadActions.Alert(Me.Page, New EnterpriseClient.Core.ClientError(ex).Message)
                End Try

                ' Writing the bin again after the first idle signal makes the posted bin what the
                ' row holds going into the second signal.
                ds.RowView(m_WarehouseBinFieldName) = WarehouseBinID

                Try
                    ASPIdleManager.SignalIdleState()

                Catch ex As EnterpriseCommon.Core.StoredProcedureException
                    OnLoadActions.Alert(Me.Page, New EnterpriseClient.Core.ClientError(ex).Message)
                End Try

                hasChanged = True
            End If

            ' True when any of the four posted fields differed from what the row or control held.
            Return hasChanged
        End Function

        ''' <summary>
        ''' Example: with FieldID "WS1" the call starts showPopup('WS1', 'WS1-value', ...), naming
        ''' the text field and hidden value field the popup fills; the URL gets the ItemID query
        ''' from GetItemID.
        ''' </summary>
        Public Overrides Function PopupStr() As String
            Return String.Format("showPopup('{0}', '{1}', '{2}', {3}, {4}, '{5}','{6}')", _
                         FieldID(), FieldID() & "-value", _
                         m_TargetURL & GetItemID(), m_PopupHeightPx, _
                         m_PopupWidthPx, m_LeftTopBorder, m_RightBottomBorder)
        End Function

        ''' <summary>
        ''' An ItemID value of "A B" gives "?ItemID=A+B"; a row without an ItemID column adds
        ''' nothing to the URL.
        ''' </summary>
        Private Function GetItemID() As String
            Dim pg As PageBase = CType(Me.Page, PageBase)
            If pg.GetDataSource(Nothing, Nothing).RowView.Row.Table.Columns.Contains("ItemID") Then
                Return "?ItemID=" & HttpUtility.UrlEncode(pg.GetDataSource(Nothing, Nothing).RowView("ItemID").ToString())
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Nothing is raised here, so a True result from DoLoadPostData leads to no change event.
        ''' </summary>
        Protected Overrides Sub DoRaisePostDataChangedEvent()
        End Sub

        ''' <summary>
        ''' Postbacks from the lists carry "Warehouse" or "WarehouseBin", and the text field carries
        ''' "lookup"; this method takes no action for any of them, so the new values reach the row
        ''' only through DoLoadPostData.
        ''' </summary>
        Protected Overrides Sub DoRaisePostBackEvent(ByVal eventArgument As String)
            If eventArgument = "lookup" Then
            End If
        End Sub

        Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
            ' Placeholders: {0} style, {1}-{3} text field, {4}/{5} button cell, {6}-{8} value
            ' field, {9} css class, {10} height, {11}-{13} text field attributes ({12}, disabled, also
            ' on both selects), {14}-{17} select ids and names, {18}/{19} options, {20}/{21} select
            ' onchange.
            Const str As String = "<table style=""TABLE-LAYOUT: fixed; " _
                & "DISPLAY: inline; VERTICAL-ALIGN: middle{0}""" _
                & "cellpadding=""0"" cellspacing=""0"">" & vbCrLf _
                & "<input type=""hidden"" id=""{1}"" name=""{2}"" {9} " _
                & "style=""width: 100%{10}"" value=""{3}"" {11}{12}{13}></input>" _
                & vbCrLf & "<tr>" & vbCrLf & _
                "<td><select id=""{14}"" name=""{15}"" {9} style=""width: 100%{10}"" {20}{12}>" & vbCrLf & _
                "{18}" & vbCrLf & "</select></td>" & vbCrLf & _
                "<td><select id=""{16}"" name=""{17}"" {9} style=""width: 100%{10}"" {21}{12}>" & vbCrLf & _
                "{19}" & vbCrLf & "</select></td>" & vbCrLf & _
                "<td width=""{4}"">{5}</td></tr>" & _
                "</table>" & vbCrLf & _
                "<input type=""hidden"" id =""{6}"" name=""{7}"" value=""{8}""></input>"
            Dim options As String
            Dim binOptions As String
            Dim onchange As String
            Dim btnHeightStr As String
            Dim classStr As String
            Dim styleStr As String
            Dim disabledTxt As String
            Dim readonlyTxt As String
            Dim onchangeWarehouse As String
            Dim onchangeBin As String

            ' The current IDs are re-read from the row on each render, so changes made during the
            ' postback show up as the selected options.
            Dim ds As DBDataSource = CType(Me.Page, PageBase).GetDataSource(Nothing, Nothing)
            Dim dc As IDataSource = ds
            m_currentWarehouse = ds.RowView(m_WarehouseFieldName).ToString()
            m_currentWarehouseBin = ds.RowView(m_WarehouseBinFieldName).ToString()
            Dim s As DataSourceView
            ' Example: a row from table "Items" gives the view name
            ' "Items.Warehouses_Via_WarehouseID".
            s = dc.GetView(ds.RowView.DataView.Table.TableName & "." & m_WarehouseDataMember)
            s.Select(New DataSourceSelectArguments, _
                New DataSourceViewSelectCallback(AddressOf Me.DataSourceViewSelectCallback))

            options = ""
            ' The option text and value are HTML-encoded, but the match against the current
            ' warehouse uses the raw string; the column name "WarehouseID" is fixed here and does
            ' not follow WarehouseFieldName.
            For Each r As DataRowView In m_Data
                Dim w As String
                w = r("WarehouseID").ToString
                Dim wHtml As String = HttpUtility.HtmlEncode(w)
                If w = m_currentWarehouse Then
                    options = options & _
                     "<option selected=""selected"" value=""" & wHtml & """>" & wHtml & "</option>"
                Else
                    options = options & _
                    "<option value=""" & wHtml & """>" & wHtml & "</option>"
                End If
            Next

            ' The same callback runs again, so m_Data now holds the bin rows and the warehouse
            ' rows are no longer reachable from it.
            s = dc.GetView(ds.RowView.DataView.Table.TableName & "." & m_WarehouseBinDataMember)
            s.Select(New DataSourceSelectArguments, _
                New DataSourceViewSelectCallback(AddressOf Me.DataSourceViewSelectCallback))
            binOptions = ""
            For Each r As DataRowView In m_Data
                Dim w As String
                w = r("WarehouseBinID").ToString
                Dim wHtml As String = HttpUtility.HtmlEncode(w)
                If w = m_currentWarehouseBin Then
                    binOptions = binOptions & _
                     "<option selected=""selected"" value=""" & wHtml & """>" & wHtml & "</option>"
                Else
                    binOptions = binOptions & _
                    "<option value=""" & wHtml & """>" & wHtml & "</option>"
                End If
            Next
            ' The default width is 200px, and Width replaces it. Example: Width 150px and Height
            ' 20px give "; width: 150px; height: 20px", and the button gets "; height: 20px".
            styleStr = "; width: 200px"
            If Not Width.IsEmpty Then styleStr = "; width: " & Width.ToString
            If Not Height.IsEmpty Then styleStr = styleStr & "; height: " & Height.ToString()
            If Not Height.IsEmpty Then
                btnHeightStr = "; height: " & Height.ToString()
            Else
                btnHeightStr = ""
            End If
            classStr = ""
            ' This first class string holds ButtonCssClass and goes only into the button markup
            ' below.
            If ButtonCssClass <> "" Then
                classStr = " class = '" & ButtonCssClass & "'"
            End If
            disabledTxt = ""
            ' The disabled attribute goes on the text field, both lists and the plain button, but
            ' not on the image link.
            If Not Enabled Then
                disabledTxt = " disabled=""disabled"""
            End If
            readonlyTxt = ""
            ' readonly is placed only on the hidden text field through placeholder {13}.
            If Not Editable Then
                readonlyTxt = " readonly=""readonly"""
            End If
            Dim btnStr As String
            ' With an image, the button is a link whose href runs the popup script; otherwise it
            ' is an input button whose onclick runs it.
            If HaveImage() Then
                btnStr = _
                   String.Format("<center><a id=""imagelink""  {2} href=""javascript:{0}"">" & _
                                     "<img src=""{1}"" style=""border: none""/></a></center>", _
                                     PopupStr(), m_ButtonImageURL, classStr)
            Else
                btnStr = String.Format("<input type=""button"" {2} " & _
                                     "style=""vertical-align: middle; width: 100%{3}"" " & _
                                     "value=""{0}"" onclick=""{1}""{4}/>", _
                                     m_ButtonText, PopupStr(), classStr, btnHeightStr, disabledTxt)
            End If

            ' classStr now carries CssClass for the field elements; the button markup above
            ' already used ButtonCssClass.
            classStr = ""
            If CssClass <> "" Then
                classStr = " class = '" & CssClass & "'"
            End If

            onchange = ""
            onchangeWarehouse = ""
            onchangeBin = ""
            ' Without AutoPostBack all three onchange strings stay empty, so changing a list posts
            ' nothing until the form is submitted some other way.
            If AutoPostBack Then
                onchange = "onchange=""" & Page.ClientScript.GetPostBackEventReference(Me, "lookup") & """"
                onchangeWarehouse = "onchange=""" & Page.ClientScript.GetPostBackEventReference(Me, "Warehouse") & """"
                onchangeBin = "onchange=""" & Page.ClientScript.GetPostBackEventReference(Me, "WarehouseBin") & """"
            End If

            ' The argument order must match the placeholder numbers in str; a missing argument
            ' makes String.Format throw.
            output.Write(String.Format(str, _
                    styleStr, FieldID(), Me.UniqueID, EscapeString(Text), _
                    m_ButtonWidth, btnStr, FieldID() & "-value", _
                    Me.UniqueID & "-value", EscapeString(Value), _
                    classStr, btnHeightStr, onchange, disabledTxt, _
                    readonlyTxt, FieldID() & "-Warehouse", _
                    Me.UniqueID & "-Warehouse", FieldID() & "-WarehouseBin", _
                    Me.UniqueID & "-WarehouseBin", options, binOptions, onchangeWarehouse, _
                    onchangeBin))

        End Sub

        ''' <summary>
        ''' The slot order must match SaveViewState: 0 base state, 1 text, 2 value. An empty slot
        ''' leaves the current value in place.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            If Not savedState Is Nothing Then
                Dim myState() As Object
                myState = CType(savedState, Object())

                If Not myState(0) Is Nothing Then
                    MyBase.LoadViewState(myState(0))
                End If

                If Not myState(1) Is Nothing Then
                    m_Text = CType(myState(1), String)
                End If

                If Not myState(2) Is Nothing Then
                    m_Value = CType(myState(2), String)
                End If
            End If
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim baseState As Object = MyBase.SaveViewState()

            ' VB sizes by upper bound, so this array has four slots and the last stays Nothing.
            Dim allStates(3) As Object
            allStates(0) = baseState
            allStates(1) = m_Text
            allStates(2) = m_Value

            Return allStates
        End Function

    End Class

End Namespace
