Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel


Namespace Controls

    ''' <summary>
    ''' Renders a text box and a button (or an image link) that opens a popup through the
    ''' client-side showPopup function, plus a hidden field that carries a second value. On postback
    ''' both posted fields are copied back into Text and Value, and Change is raised if either one
    ''' differed. Text and Value also travel through view state, so the comparison on the next
    ''' postback has the previous values to check against.
    ''' </summary>
    <DefaultProperty("Text"), _
     DefaultBindingProperty("Text"), _
     ToolboxData("<{0}:popupcontrol runat=server></{0}:popupcontrol>")> _
    Public Class PopupControl
        Inherits PopupControlAbstract

        Protected m_ButtonWidth As Unit
        Protected m_ButtonText As String
        Protected m_ButtonImageURL As String
        ''' <summary>
        ''' Written unquoted into the showPopup call as numeric arguments, so they reach the script
        ''' as numbers; with no assignment they are 0.
        ''' </summary>
        Protected m_PopupHeightPx As Integer
        Protected m_PopupWidthPx As Integer
        Protected m_TargetURL As String
        ''' <summary>
        ''' CSS border strings passed quoted as the last two showPopup arguments. The DefaultValue
        ''' attributes on their properties only describe defaults to designers and do not assign
        ''' these fields, so they stay Nothing until set.
        ''' </summary>
        Protected m_LeftTopBorder As String
        Protected m_RightBottomBorder As String

        ''' <summary>
        ''' m_Text is the visible text box, posted under UniqueID; m_Value is the hidden input,
        ''' posted under UniqueID &amp; "-value".
        ''' </summary>
        Protected m_Text As String
        Protected m_Value As String

        ''' <summary>
        ''' When True, Render puts an onchange handler holding a postback reference on the text box.
        ''' </summary>
        Protected m_AutoPostBack As Boolean

        ''' <summary>
        ''' Raised through DoRaisePostDataChangedEvent, which the page calls only after LoadPostData
        ''' has returned True for this control.
        ''' </summary>
        Public Event Change(ByVal Sender As Object, ByVal E As EventArgs)

        Protected Sub OnChange(ByVal E As EventArgs)
            RaiseEvent Change(Me, E)
        End Sub

        <DefaultValue(False)> _
        Public Property AutoPostBack() As Boolean
            Get
                Return m_AutoPostBack
            End Get
            Set(ByVal Value As Boolean)
                m_AutoPostBack = Value
            End Set
        End Property

        ''' <summary>
        ''' When False, the text box is rendered readonly, so the user cannot type into it and it
        ''' changes only through script.
        ''' </summary>
        Private m_Editable As Boolean

        <DefaultValue(False)> _
        Public Property Editable() As Boolean
            Get
                Return m_Editable
            End Get
            Set(ByVal Value As Boolean)
                m_Editable = Value
            End Set
        End Property

        ''' <summary>
        ''' Passed to String.Format as the td width of the button cell, so its ToString form, such
        ''' as "18px", ends up in the markup.
        ''' </summary>
        <DefaultValue("18px")> _
        Public Property ButtonWidth() As Unit
            Get
                Return m_ButtonWidth
            End Get
            Set(ByVal Value As Unit)
                m_ButtonWidth = Value
            End Set
        End Property

        <DefaultValue("...")> _
        Public Property ButtonText() As String
            Get
                Return m_ButtonText
            End Get
            Set(ByVal Value As String)
                m_ButtonText = Value
            End Set
        End Property

        <DefaultValue("")> _
        Public Property ButtonCssClass() As String
            Get
                Return m_ButtonCssClass
            End Get
            Set(ByVal Value As String)
                m_ButtonCssClass = Value
            End Set
        End Property


        Public Property ButtonImageURL() As String
            Get
                Return m_ButtonImageURL
            End Get
            Set(ByVal Value As String)
                m_ButtonImageURL = Value
            End Set
        End Property

        Public Property PopupHeightPx() As Integer
            Get
                Return m_PopupHeightPx
            End Get
            Set(ByVal Value As Integer)
                m_PopupHeightPx = Value
            End Set
        End Property

        Public Property PopupWidthPx() As Integer
            Get
                Return m_PopupWidthPx
            End Get
            Set(ByVal Value As Integer)
                m_PopupWidthPx = Value
            End Set
        End Property

        Public Property TargetURL() As String
            Get
                Return m_TargetURL
            End Get
            Set(ByVal Value As String)
                m_TargetURL = Value
            End Set
        End Property

        <DefaultValue("2px solid #d0d0f0")> _
        Public Property LeftTopBorder() As String
            Get
                Return m_LeftTopBorder
            End Get
            Set(ByVal Value As String)
                m_LeftTopBorder = Value
            End Set
        End Property

        <DefaultValue("2px solid #7070a0")> _
        Public Property RightBottomBorder() As String
            Get
                Return m_RightBottomBorder
            End Get
            Set(ByVal Value As String)
                m_RightBottomBorder = Value
            End Set
        End Property


        <PersistenceMode(PersistenceMode.InnerDefaultProperty), _
         Bindable(True)> _
        Public Property Text() As String
            Get
                Return m_Text
            End Get
            Set(ByVal Value As String)
                m_Text = Value
            End Set
        End Property

        <Bindable(True)> _
        Public Property Value() As String
            Get
                Return m_Value
            End Get
            Set(ByVal Value As String)
                m_Value = Value
            End Set
        End Property


        ''' <summary>
        ''' True only for a non-null, non-empty URL; Render uses it to choose the image link over
        ''' the input button.
        ''' </summary>
        Function HaveImage() As Boolean
            If m_ButtonImageURL Is Nothing Then
                Return False
            End If

            If (m_ButtonImageURL <> "") Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Client id of the visible text box; the hidden field's id adds "-value" to it. For a
        ''' ClientID of "ctl00_Pick" the ids are "ctl00_Pick-field" and "ctl00_Pick-field-value",
        ''' while the name attributes use UniqueID so that the posted keys match DoLoadPostData.
        ''' </summary>
        Function FieldID() As String
            Return ClientID + "-field"
        End Function

        ''' <summary>
        ''' Builds the script call that opens the popup. For example, with TargetURL "pick.aspx",
        ''' height 300 and width 400, it gives showPopup('ctl00_Pick-field',
        ''' 'ctl00_Pick-field-value', 'pick.aspx', 300, 400, ...) followed by the two border
        ''' strings. Overridable so that a subclass can emit a different call.
        ''' </summary>
        Public Overridable Function PopupStr() As String
            Return String.Format("showPopup('{0}', '{1}', '{2}', {3}, {4}, '{5}','{6}')", FieldID(), FieldID() & "-value", m_TargetURL, m_PopupHeightPx, m_PopupWidthPx, m_LeftTopBorder, m_RightBottomBorder)
        End Function

        ''' <summary>
        ''' Called from the popup page's server code. It writes a minimal page whose script calls
        ''' parent.window.closePopup, then Response.End stops the rest of that request's output.
        ''' </summary>
        Public Shared Sub ClosePopup()
            HttpContext.Current.Response.Write("<html><body><script>parent.window.closePopup(document)</script></body></html>")
            HttpContext.Current.Response.End()
        End Sub

        ''' <summary>
        ''' HTML-decodes first so that entities such as &amp;amp; become plain characters, then
        ''' encodes the result for a single-quoted JavaScript literal.
        ''' </summary>
        Public Shared Function JsEscape(ByVal s As String) As String
            Return HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlDecode(s))
        End Function

        ''' <summary>
        ''' Sends the chosen text and value from the popup back to the parent page's setFieldData,
        ''' which fills the two fields. The value defaults to an empty string, and the request ends
        ''' afterwards.
        ''' </summary>
        Public Shared Sub ReturnValue(ByVal Text As String, Optional ByVal Value As String = "")
            HttpContext.Current.Response.Write(String.Format("<html><body><script>parent.window.setFieldData(document, '{0}', '{1}');</script></body></html>", _
                                                             JsEscape(Text), JsEscape(Value)))
            HttpContext.Current.Response.End()
        End Sub


        ''' <summary>
        ''' The text box's name is UniqueID, so the page finds this control in the form data and
        ''' calls this method. Each field is compared with the value restored from view state, and
        ''' the method returns True if either changed. For example, with Text "A" and a posted "B",
        ''' Text becomes "B" and Change follows. VB string comparison treats Nothing as "", so a
        ''' missing key counts as unchanged when the current value is empty.
        ''' </summary>
        Protected Overrides Function DoLoadPostData(ByVal PostDataKey As String, ByVal Values As System.Collections.Specialized.NameValueCollection) As Boolean
            Dim RetVal As Boolean
            If (Text <> Values(UniqueID)) Then
                Text = Values(UniqueID)
                RetVal = True
            End If

            If (Value <> Values(UniqueID & "-value")) Then
                Value = Values(UniqueID & "-value")
                RetVal = True
            End If
            Return RetVal
        End Function

        Protected Overrides Sub DoRaisePostDataChangedEvent()
            OnChange(EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Does nothing. An AutoPostBack submit still posts both fields, so changes reach handlers
        ''' through the post-data path and Change.
        ''' </summary>
        Protected Overrides Sub DoRaisePostBackEvent(ByVal eventArgument As String)
        End Sub

        ''' <summary>
        ''' Backing field for ButtonCssClass, rendered as a class attribute on the button or on the
        ''' image link.
        ''' </summary>
        Dim m_ButtonCssClass As String

        ''' <summary>
        ''' Builds attribute fragments first and then writes the whole table in one call. The
        ''' control's Height, when set, applies to the table, the text box and the button; when it
        ''' is not set, the text box and the button use 100%.
        ''' </summary>
        Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)

            ' With Width 300px and no Height, the table style gets "; width: 300px" and HeightStr
            ' is "; height: 100%". With no Width, 200px is used.
            Dim WidthStr As String = "; width: 200px"
            If Not Width.IsEmpty Then
                WidthStr = "; width: " & Width.ToString
            End If
            If Not Height.IsEmpty Then
                WidthStr = WidthStr & "; height: " & Height.ToString
            End If
            Dim HeightStr As String
            If Not Height.IsEmpty Then
                HeightStr = "; height: " & Height.ToString
            Else
                HeightStr = "; height: 100%"
            End If
            Dim ButtonCssClassStr As String = ""
            If ButtonCssClass <> "" Then
                ButtonCssClassStr = " class = '" & ButtonCssClass & "'"
            End If

            Dim DisabledStr As String = ""
            If Not Enabled Then
                DisabledStr = " disabled=""disabled"""
            End If

            Dim EditableStr As String = ""
            If Not Editable Then
                EditableStr = " readonly=""readonly"""
            End If


            ' The disabled attribute is added only to the input button form; the image link uses a
            ' javascript: href instead of onclick.
            Dim ButtonMarkup As String
            If HaveImage() Then
                ButtonMarkup = String.Format("<center><a id=""imagelink""  {2} href=""javascript:{0}""><img src=""{1}"" style=""border: none""/></a></center>", PopupStr(), m_ButtonImageURL, ButtonCssClassStr)
            Else
                ButtonMarkup = String.Format("<input type=""button"" {2} style=""vertical-align: middle; width: 100%{3}"" value=""{0}"" onclick=""{1}""{4}/>", m_ButtonText, PopupStr, ButtonCssClassStr, HeightStr, DisabledStr)
            End If

            Dim CSSClassStr As String = ""
            If CssClass <> "" Then
                CSSClassStr = " class = '" & CssClass & "'"
            End If

            Dim onChangeStr As String = ""
            If AutoPostBack Then
                onChangeStr = "onchange=""" & Page.ClientScript.GetPostBackEventReference(Me, Nothing) & """"
            End If

            ' Arguments 0–13 map in order: the table style, the text box id, name and encoded
            ' Text, the button cell width and markup, the hidden field id, name and encoded Value,
            ' then the class, height, onchange, disabled and readonly fragments.
            output.Write(String.Format("<table style=""TABLE-LAYOUT: fixed; DISPLAY: inline; VERTICAL-ALIGN: middle{0}""" + _
                                       "cellpadding=""0"" cellspacing=""0"">" + vbCrLf + _
                                       "<tr><td><input type=""text"" id=""{1}"" name=""{2}"" {9} style=""width: 100%{10}"" value=""{3}"" {11}{12}{13}></input></td>" + vbCrLf + _
                                       "<td width=""{4}"">{5}</td></tr></table>" + vbCrLf + _
                                       "<input type=""hidden"" id =""{6}"" name=""{7}"" value=""{8}""></input>", _
                                       WidthStr, _
                                       FieldID(), _
                                       UniqueID, _
                                       EscapeString(Text), _
                                       m_ButtonWidth, _
                                       ButtonMarkup, _
                                       FieldID() & "-value", _
                                       UniqueID & "-value", _
                                       EscapeString(Value), _
                                       CSSClassStr, _
                                       HeightStr, _
                                       onChangeStr, _
                                       DisabledStr, _
                                       EditableStr))
        End Sub

        ''' <summary>
        ''' HTML-encodes values placed in attributes. JsEscape decodes entities on the popup side,
        ''' so encoded text is not encoded twice in script.
        ''' </summary>
        Protected Shared Function EscapeString(ByVal S As String) As String
            Return HttpUtility.HtmlEncode(S)
        End Function

        ''' <summary>
        ''' Reads the array that SaveViewState writes: slot 0 is the base state, 1 is Text and 2 is
        ''' Value. Null slots are skipped, so those fields keep their current values.
        ''' </summary>
        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            If savedState IsNot Nothing Then
                Dim TempArr As Object() = DirectCast(savedState, Object())

                If TempArr(0) IsNot Nothing Then
                    MyBase.LoadViewState(TempArr(0))
                End If

                If TempArr(1) IsNot Nothing Then
                    m_Text = CStr(TempArr(1))
                End If

                If TempArr(2) IsNot Nothing Then
                    m_Value = CStr(TempArr(2))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns an array on every call; the slot order must stay in step with LoadViewState.
        ''' </summary>
        Protected Overrides Function SaveViewState() As Object
            Dim RetVal(3) As Object
            Dim BaseValue As Object

            BaseValue = MyBase.SaveViewState()

            RetVal(0) = BaseValue
            RetVal(1) = m_Text
            RetVal(2) = m_Value

            Return RetVal
        End Function


    End Class

    ''' <summary>
    ''' Implements the two postback interfaces by forwarding each call to a protected MustOverride
    ''' method, so subclasses supply the behaviour without redeclaring the interface members.
    ''' </summary>
    Public MustInherit Class PopupControlAbstract
        Inherits WebControl
        Implements IPostBackDataHandler, IPostBackEventHandler

        Protected MustOverride Function DoLoadPostData(ByVal PostDataKey As String, ByVal Values As System.Collections.Specialized.NameValueCollection) As Boolean
        Protected MustOverride Sub DoRaisePostDataChangedEvent()
        Protected MustOverride Sub DoRaisePostBackEvent(ByVal eventArgument As String)

        Public Function LoadPostData(ByVal PostDataKey As String, ByVal Values As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
            Return DoLoadPostData(PostDataKey, Values)
        End Function

        Public Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent
            DoRaisePostDataChangedEvent()
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
            DoRaisePostBackEvent(eventArgument)
        End Sub
    End Class

End Namespace
