Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Collections.Generic
Imports System.Drawing.Design
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports System.Linq
Imports EnterpriseCommon.QueryBuilder
Imports EnterpriseASPClient.Core

Namespace Controls

    <DefaultProperty("Text"), _
     ToolboxData("<{0}:SearchPanel runat=""server"" />")> _
    Public Class SearchPanel
        Inherits WebControl
        Implements IPostBackEventHandler

        Dim m_clauses As List(Of QExpr) = New List(Of QExpr)                         ' collection of clause browse fields
        Dim m_CurrentField As String                        ' search clause field
        Dim m_CurrentCondition As String                   ' search clause condition
        Dim m_ConditionList() As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)() _
            {New KeyValuePair(Of String, String)("QEquals", "="), _
            New KeyValuePair(Of String, String)("QGreater", "&gt;"), _
            New KeyValuePair(Of String, String)("QLess", "&lt;"), _
            New KeyValuePair(Of String, String)("QLike", "Like")}

        Public Event ExpressionChanged(ByVal Sender As Object, ByVal clauses As List(Of QExpr))

        Protected Sub OnExpressionChanged()
            RaiseEvent ExpressionChanged(Me, m_clauses)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            If FindGridView() IsNot Nothing Then
                If Not IsRootSearch() Then
                    Enabled = False
                End If
            End If
        End Sub

#Region "IPostBackEventHandler Members"


        ''' <summary>
        ''' Entry point for IPostBackEventHandler interface.
        ''' When search button clicked enterprise grid should fetch data from DataSource
        ''' </summary>
        ''' <param name="eventArgument">
        ''' Argument to be parsed. Expected arg has the following format:
        ''' FieldName;Condition; Value, where FieldName - query field name; 
        ''' Condition - search condition; Value - search value
        ''' </param>
        ''' <remarks>
        ''' How to implement searching in grids:
        ''' - handle ExpressionChanged event in your custom web code. All search clauses are passed 
        '''   as argument.
        ''' - implement datasource event handler for Filtering event and add all clauses in this event handler
        ''' </remarks>
        Private Sub IPostBackEventHandler_RaisePostBackEvent(ByVal eventArgument As String) _
            Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
            If (FindGridView() Is Nothing OrElse FindDataSource() Is Nothing) Then Return
            Dim clause As QExpr = Nothing
            Try
                If (eventArgument = "Clear") Then
                    m_clauses.Clear()
                    Return
                End If

                Dim idx As Integer = eventArgument.IndexOf(";"c, 0)
                If (idx <= 0) Then Return
                m_CurrentField = eventArgument.Substring(0, idx)

                Dim idx1 As Integer = eventArgument.IndexOf(";"c, idx + 1)
                If (idx1 <= idx + 1) Then Return
                m_CurrentCondition = eventArgument.Substring(idx + 1, idx1 - idx - 1)

                If (idx1 + 1 >= eventArgument.Length) Then Return
                Dim val As String = eventArgument.Substring(idx1 + 1)
                Dim fld As QField = New QField(m_CurrentField)
                Select Case m_CurrentCondition
                    Case "QEquals"
                        clause = New QEquals(fld, GetTypedExpression(m_CurrentField, val))
                    Case "QLess"
                        clause = New QLess(fld, GetTypedExpression(m_CurrentField, val))
                    Case "QGreater"
                        clause = New QGreater(fld, GetTypedExpression(m_CurrentField, val))
                    Case "QLike"
                        clause = New QLike(New QStringCast(fld, Not IsRootSearch()), New QStringExpr(val & "%"))
                End Select
            Catch ex As Exception
                ' A value that the column's type cannot take is told to the user; the search stays.
                OnLoadActions.Alert(Page, New EnterpriseClient.Core.ClientError(ex).Message)
            Finally
                If (clause IsNot Nothing) Then
                    m_clauses.Add(clause)
                End If
                ' Without a new clause the stored ones still apply, as the expression shows them.
                If m_clauses.Count > 0 Then
                    ApplySearch(New QAnd(m_clauses))
                Else
                    ApplySearch(Nothing)
                End If

                FindGridView().DataBind()
                OnExpressionChanged()
            End Try
        End Sub
#End Region

        Dim m_GridID As String

        ''' <summary>
        ''' Search grid name
        ''' </summary>
        <IDReferenceProperty(GetType(GridView)), _
         System.ComponentModel.TypeConverter(GetType(GridViewConverter)), _
         Themeable(False), _
         Browsable(True)> _
        Public Property GridID() As String
            Get
                Return m_GridID
            End Get
            Set(ByVal Value As String)
                m_GridID = Value
            End Set
        End Property

        ''' <summary>
        ''' Search expression. This property can be bound to SearchPanel expression label via databinding.
        ''' </summary>
        <Browsable(False)> _
        Public ReadOnly Property Expression() As String
            Get
                Dim RetVal As String = ""

                If m_clauses.Count = 0 Then
                    Return RetVal
                End If

                RetVal = HttpUtility.HtmlEncode((New QAnd(m_clauses)).ToString())
                Return RetVal
            End Get

        End Property

        Dim m_SearchButtonText As String = "Search"

        ''' <summary>
        ''' The text on the search button.
        ''' </summary>
        <Browsable(True), DefaultValue("Search")> _
        Public Property SearchButtonText() As String
            Get
                Return m_SearchButtonText
            End Get
            Set(ByVal Value As String)
                m_SearchButtonText = Value
            End Set
        End Property

        Dim m_ClearButtonText As String = "Clear"

        ''' <summary>
        ''' Text on the clear button
        ''' </summary>
        <Browsable(True), DefaultValue("Clear")> _
                Public Property ClearButtonText() As String
            Get
                Return m_ClearButtonText
            End Get
            Set(ByVal Value As String)
                m_ClearButtonText = Value
            End Set
        End Property

        Dim m_ExpressionLabel As String = "Search Expression"

        ''' <summary>
        ''' Label shown before the search expression.
        ''' </summary>
        <Browsable(True), DefaultValue("Search Expression")> _
        Public Property ExpressionLabel() As String
            Get
                Return m_ExpressionLabel
            End Get
            Set(ByVal Value As String)
                m_ExpressionLabel = Value
            End Set
        End Property

        Dim m_Visible As Boolean = True

        ''' <summary>
        ''' Visible flag. If this flag is set to false, the search panel will be hidden.
        ''' </summary>
        Public Shadows Property Visible() As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal Value As Boolean)
                m_Visible = Value
            End Set
        End Property

        ''' <summary>
        ''' Generates expression control markup.
        ''' </summary>
        ''' <param name="output"></param>
        Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
            Dim fields As String = ""

            m_Grid = FindGridView()

            If m_Grid IsNot Nothing Then
                For Each c As DataControlField In m_Grid.Columns
                    If TypeOf c Is BoundField Then
                        fields &= AddOption(CType(c, BoundField).DataField, c.HeaderText, m_CurrentField)
                    ElseIf TypeOf c Is TemplateField AndAlso _
                            CType(c, TemplateField).SortExpression IsNot Nothing AndAlso _
                            CType(c, TemplateField).SortExpression.Trim() <> "" Then
                        fields &= AddOption(CType(c, TemplateField).SortExpression, c.HeaderText, m_CurrentField)
                    End If
                Next
            End If

            Dim onsearchStr As String = "onclick=""__doPostBack('" & Me.UniqueID & "', doSearch('" & Me.UniqueID & "'))"""
            Dim oncloseStr As String = "onclick=""" & Page.ClientScript.GetPostBackEventReference(Me, "Clear") & """"


            Dim Conditions As String = ""
            For Each KV As KeyValuePair(Of String, String) In m_ConditionList
                Conditions &= AddOption(KV.Key, KV.Value, m_CurrentCondition)
            Next

            Dim DisabledStr As String = ""
            If Not Enabled Then
                DisabledStr = " disabled='disabled'"
            End If

            Dim DispStr As String = "visibility:visible;display:block;"
            If Not m_Visible Then
                DispStr = "visibility:hidden;display:none;"
            End If


            Dim strOut As String = String.Format("<table width = '100%' id='{8}' style='{10}'><tr><td colspan='2'> {7}: </td><td colspan='3'>{4}</td></tr><tr><td width='25%'><select id='cb{0}FieldName'{9} style='width:100%'>{1}</select></td><td width='50px'><select id='cb{0}Condition'{9} style='width:50px'>" & Conditions & "</select></td><td width='75%'><input type='text' id='txt{0}Expression'{9} style='width:99%'/></td><td width='50px'><input type='button' id='btn{0}Search'{9} value='{5}' {2} /></td><td width='50px'><input type='button' id='btn{0}Clear'{9} value='{6}' {3} /></td></tr></table>", _
                    UniqueID, fields, onsearchStr, oncloseStr, Expression, m_SearchButtonText, m_ClearButtonText, m_ExpressionLabel, ClientID, DisabledStr, DispStr)

            output.Write(strOut)
        End Sub


        ''' <summary>
        ''' Restore state
        ''' </summary>
        ''' <param name="savedState"></param>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            If savedState IsNot Nothing Then
                Dim TempArr As Object() = DirectCast(savedState, Object())
                Dim clausesString As String

                If (TempArr(0) IsNot Nothing) Then
                    MyBase.LoadViewState(TempArr(0))
                End If
                If TempArr(1) IsNot Nothing Then
                    m_CurrentField = CStr(TempArr(1))
                End If
                If TempArr(2) IsNot Nothing Then
                    m_CurrentCondition = CStr(TempArr(2))
                End If
                If TempArr(3) IsNot Nothing Then
                    clausesString = CStr(TempArr(3))
                    DeserializeClauses(clausesString)
                End If
                If TempArr(4) IsNot Nothing Then
                    m_Visible = CBool(TempArr(4))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Save control state
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            Dim BaseValue As Object = MyBase.SaveViewState()
            Dim RetVal(4) As Object

            RetVal(0) = BaseValue
            RetVal(1) = m_CurrentField
            RetVal(2) = m_CurrentCondition
            RetVal(3) = SerializeClauses()
            RetVal(4) = m_Visible
            Return RetVal
        End Function

        ''' <summary>
        ''' Cut from CSLA Library
        ''' </summary>
        ''' <param name="val"></param>
        ''' <param name="txt"></param>
        ''' <param name="defVal"></param>
        Private Function AddOption(ByVal val As String, ByVal txt As String, _
            ByVal defVal As String) As String
            If val Is Nothing Then Return ""
            If defVal IsNot Nothing AndAlso _
                val = defVal Then
                Return "<option value='" & val & "' selected>" & txt & "</option>"
            Else
                Return "<option value='" & val & "'>" & txt & "</option>"
            End If
        End Function


        Dim m_Grid As GridView = Nothing
        Dim m_DataSource As DBDataSource = Nothing

        ''' <summary>
        ''' Find grid containing the control
        ''' </summary>
        Private Function FindGridView() As GridView
            If m_Grid Is Nothing Then
                m_Grid = ControlFinder.FindGridView(Me, m_GridID)
            End If
            Return m_Grid
        End Function

        ''' <summary>
        ''' Find data source linked with the grid containing the control
        ''' </summary>
        ''' <param name="DataSourceID"></param>
        Private Function FindDataSource(Optional ByVal DataSourceID As String = Nothing) As DBDataSource
            If m_DataSource Is Nothing Then
                m_DataSource = ControlFinder.FindGridViewDataSource(Me, m_GridID, DataSourceID)
            End If
            Return m_DataSource
        End Function

        ''' <summary>
        ''' Converts string to a typed expression. The type is taken from the column data type
        ''' that corresponds to the field where the search clause is made.  
        ''' </summary>
        ''' <param name="fieldName"></param>
        ''' <param name="val"></param>
        ''' <remarks>
        ''' If the column is not found the string expression is returned
        ''' </remarks>
        Public Function GetTypedExpression(ByVal fieldName As String, ByVal val As String) As QExpr
            Dim gr As GridView = FindGridView()
            If (gr Is Nothing OrElse gr.DataSourceID Is Nothing OrElse gr.DataMember Is Nothing) Then
                Return New QStringExpr(val)
            End If

            Dim ds As DBDataSource = FindDataSource(gr.DataSourceID)

            If ds Is Nothing Then Return New QStringExpr(val)

            If ds.State.BusinessObject.DataSet.Tables.Contains(gr.DataMember) Then
                Dim dt As DataTable = ds.State.BusinessObject.DataSet.Tables(gr.DataMember)

                If (dt.Columns.Contains(fieldName)) Then
                    Dim dc As DataColumn = dt.Columns(fieldName)
                    Return QExpr.WrapValue(Convert.ChangeType(val, dc.DataType))
                End If
            End If

            Return New QStringExpr(val)
        End Function

        ''' <summary>
        ''' The code block inserts javascript method doSearch() that
        ''' prepares input parameter for server side RaisePostBackEvent()
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub SearchPanel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
            Dim scriptBlock As String = "function doSearch(id)" & _
                                        "{var el1 = document.getElementById('cb' + id + 'FieldName');" & _
                                        "var el2 = document.getElementById('cb'+id +'Condition');" & _
                                        "var el3 = document.getElementById('txt' +id+ 'Expression');" & _
                                        "return el1.value+';'+el2.value+';'+el3.value;}"
            Page.ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "doSearchString", "<script>" & vbCrLf & "<!--" & vbCrLf & scriptBlock & vbCrLf & "// -->" & vbCrLf & "</script>")
        End Sub


        ''' <summary>
        ''' Serializes search clauses
        ''' </summary>
        ''' <returns>serialized string</returns>
        Private Function SerializeClauses() As String
            Dim writer As New System.IO.StringWriter()

            Dim ser As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(List(Of QExpr)))

            ser.Serialize(writer, m_clauses)
            Dim str As String = writer.ToString()
            writer.Close()
            Return str
        End Function

        ''' <summary>
        ''' Deserializes search clauses
        ''' </summary>
        ''' <param name="clausesString">serialized string</param>
        Private Sub DeserializeClauses(ByVal clausesString As String)
            If clausesString Is Nothing OrElse _
                clausesString = "" Then
                Return
            End If

            Dim reader As New IO.StringReader(clausesString)

            Dim ser As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(List(Of QExpr)))

            Dim settings As New System.Xml.XmlReaderSettings()
            settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            settings.XmlResolver = Nothing

            Dim o As Object = ser.Deserialize(System.Xml.XmlReader.Create(reader, settings))

            If (o IsNot Nothing) Then
                m_clauses = DirectCast(o, List(Of QExpr))
            End If
        End Sub

        ''' <summary>
        ''' Applies search expression to the grid
        ''' </summary>
        ''' <param name="expr"></param>
        Private Sub ApplySearch(ByVal expr As QExpr)
            Diag.Trace(expr)
            If (m_Grid Is Nothing OrElse m_DataSource Is Nothing OrElse m_Grid.DataMember Is Nothing) Then
                Return
            End If

            If IsRootSearch() Then
                If (m_DataSource.State.Key.TableType <> DBTableType.Regular) Then Return
                ApplyListSearch(expr)
            Else
                ApplyDetailSearch(expr)
            End If
        End Sub

        ''' <summary>
        ''' Checks if the grid and data source 
        ''' </summary>
        Private Function IsRootSearch() As Boolean
            Return FindGridView().DataMember.ToLower() = _
                FindDataSource().State.BusinessObject.DataSet.Tables(0).TableName.ToLower()
        End Function

        ''' <summary>
        ''' sends the list of classes to the business object DataPump and fills 
        ''' default DataTable with the rows from selected classes
        ''' </summary>
        Private Sub ApplyListSearch(ByVal expr As QExpr)
            Diag.Trace(expr)
            Dim ds As DBDataSource = FindDataSource()
            ds.State.BusinessObject.DataPump.SearchExpr = expr
            ds.State.BusinessObject.Fill(Nothing)
        End Sub

        ''' <summary>
        ''' Filter detail table with the given expression
        ''' </summary>
        ''' <param name="expr"></param>
        Private Sub ApplyDetailSearch(ByVal expr As QExpr)
            Diag.Trace(expr)
            Dim sexpr As String = Nothing
            If (expr IsNot Nothing) Then
                sexpr = expr.ToString()
            End If
            FindDataSource().State.BusinessObject.FilterTable(m_Grid.DataMember, sexpr)
        End Sub


    End Class



End Namespace
