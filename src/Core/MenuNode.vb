' Represents a menu tree deserialized from XML with a "Menu" root and nested "Node" elements,
' whose attributes map to Text, ImageUrl, NavigateUrl, ObjectName and Target. Crop removes items
' the mapper denies and branches left empty. ToJSON emits one level of children as JavaScript
' objects: branches carry a subUrl and an expanded flag, and leaves carry their target URL.
' Expanded state is not serialized and is managed through SetExpanded, EnsureOneNodeExpanded and
' ExpandOneChild.
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Configuration
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml.Serialization

Namespace Core
<Serializable()> <XmlRoot("Menu")> Public Class MenuNode
    ''' <summary>
    ''' Nothing means the value has not been computed yet; Id fills it on first read and never
    ''' recomputes it, so later changes to Text or ObjectName do not alter it.
    ''' </summary>
    Private m_Id As String = Nothing
    Private m_Text As String = ""
    Private m_ImageUrl As String = ""
    Private m_NavigateUrl As String = ""
    Private m_ObjectName As String = ""
    Private m_Target As String = ""
    Private m_Expanded As Boolean = False

    Public Sub Noop()
    End Sub

    <XmlAttribute()> Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal value As String)
            m_Text = value
        End Set
    End Property

    <XmlAttribute()> Public Property ImageUrl() As String
        Get
            Return m_ImageUrl
        End Get
        Set(ByVal value As String)
            m_ImageUrl = value
        End Set
    End Property

    <XmlAttribute()> Public Property NavigateUrl() As String
        Get
            Return m_NavigateUrl
        End Get
        Set(ByVal value As String)
            m_NavigateUrl = value
        End Set
    End Property

    <XmlAttribute()> Public Property ObjectName() As String
        Get
            Return m_ObjectName
        End Get
        Set(ByVal value As String)
            m_ObjectName = value
        End Set
    End Property

    <XmlAttribute()> Public Property Target() As String
        Get
            Return m_Target
        End Get
        Set(ByVal value As String)
            m_Target = value
        End Set
    End Property

    ''' <summary>
    ''' Each child is written as a repeated "Node" element directly inside its parent, with no
    ''' wrapper element.
    ''' </summary>
    <XmlElement("Node")> Public Property Nodes() As MenuNode()
        Get
            Return m_Nodes
        End Get
        Set(ByVal value() As MenuNode)
            m_Nodes = value
        End Set
    End Property
    ''' <summary>
    ''' Starts empty rather than Nothing, but HasChildren still checks for Nothing because the
    ''' setter accepts it.
    ''' </summary>
    Private m_Nodes() As MenuNode = New MenuNode() {}

    ''' <summary>
    ''' Replaces each run of non-word characters with a single underscore; for example, "Sales &amp;
    ''' Orders" becomes "Sales_Orders".
    ''' </summary>
    Private Shared Function MakeId(ByVal str As String) As String
        Static trash As New Regex("\W+")
        Return trash.Replace(str, "_")
    End Function

    <XmlIgnore()> Public Property Expanded() As Boolean
        Get
            Return m_Expanded
        End Get
        Set(ByVal value As Boolean)
            m_Expanded = value
        End Set
    End Property

    ''' <summary>
    ''' When StringHelper.Nihil reports ObjectName as empty, the id comes from Text; otherwise it is
    ''' ObjectName itself. Two nodes with the same text therefore share an id, and lookups return
    ''' the first one.
    ''' </summary>
    <XmlIgnore()> Public ReadOnly Property Id() As String
        Get
            If m_Id Is Nothing Then
                SyncLock GetType(MenuNode)
                    If StringHelper.Nihil(m_ObjectName, False) Then
                        m_Id = MakeId(m_Text)
                    Else
                        m_Id = m_ObjectName
                    End If
                End SyncLock
            End If
            Return m_Id
        End Get
    End Property

    ''' <summary>
    ''' Checks the direct children first and then searches each child's subtree in order, so a
    ''' shallower match wins over a deeper one; the node itself is never compared.
    ''' </summary>
    Public Function LocateChildById(ByVal id As String) As MenuNode
        If m_Nodes Is Nothing Then
            Return Nothing
        End If

        For Each child As MenuNode In m_Nodes
            If child.Id = id Then
                Return child
            End If
        Next

        For Each child As MenuNode In m_Nodes
            Dim found As MenuNode = child.LocateChildById(id)
            If found IsNot Nothing Then
                Return found
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An unknown id is logged and changes nothing.
    ''' </summary>
    Public Sub SetExpanded(ByVal id As String, ByVal expand As Boolean)
        Diag.Trace(id)
        Dim node As MenuNode = LocateChildById(id)
        If node Is Nothing Then
            Diag.Dbg("unable to locate child: {0}", id)
        Else
            node.Expanded = expand
        End If
    End Sub

    ''' <summary>
    ''' Keeps the first expanded child and collapses later ones, or expands the first child if none
    ''' is expanded. For example, A(expanded), B, C(expanded) becomes only A expanded.
    ''' </summary>
    Public Sub EnsureOneNodeExpanded()
        If HasChildren() Then
            Dim expandedFound As Boolean = False
            For Each child As MenuNode In m_Nodes
                If child.Expanded Then
                    If expandedFound Then
                        child.Expanded = False
                    Else
                        expandedFound = True
                    End If
                End If
            Next
            If Not expandedFound Then
                m_Nodes(0).Expanded = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expands every direct child whose Id matches and collapses the rest, so an unknown id
    ''' collapses them all; grandchildren are untouched.
    ''' </summary>
    Public Sub ExpandOneChild(ByVal id As String)
        If HasChildren() Then
            For Each child As MenuNode In m_Nodes
                If child.Id = id Then
                    child.Expanded = True
                Else
                    child.Expanded = False
                End If
            Next
        End If
    End Sub

    Private Function HasChildren() As Boolean
        Return m_Nodes IsNot Nothing AndAlso m_Nodes.Length > 0
    End Function

    Private Function ToJsObject(ByVal mapper As IMenuMapper) As String
        If HasChildren() Then
            Return BranchToJsObject(mapper)
        Else
            Return LeafToJsObject(mapper)
        End If
    End Function

    ''' <summary>
    ''' Passes True only for an expanded branch and Nothing otherwise.
    ''' </summary>
    Private Function BranchToJsObject(ByVal mapper As IMenuMapper) As String
        Dim expanded As Object = Nothing
        If m_Expanded Then
            expanded = True
        End If
        Return JsHelper.ToJsObject( _
            "name", mapper.TranslateText(m_Text), _
            "id", Id, _
            "image", mapper.GetRealUrl(m_ImageUrl), _
            "subUrl", mapper.GetSubUrl(Id), _
            "expanded", expanded)
    End Function

    Private Function LeafToJsObject(ByVal mapper As IMenuMapper) As String
        Dim translatedText As String = mapper.TranslateText(m_Text)
        Dim fullNavUrl As String = mapper.GetRealUrl(m_NavigateUrl)
        ' The setting is read for every leaf. When it equals "true", ignoring case and surrounding
        ' spaces, the translated text is appended; for example, "My Orders" on "/app/o.aspx" gives
        ' "/app/o.aspx?PageTitle=My+Orders".
        Dim titleOverride As String = Config.GetSetting("TitleOverride", "false")
        If titleOverride IsNot Nothing AndAlso titleOverride.Trim().ToLower() = "true" Then
            fullNavUrl &= "?PageTitle=" & HttpUtility.UrlEncode(translatedText)
        End If

        Return JsHelper.ToJsObject( _
          "name", translatedText, _
          "image", mapper.GetRealUrl(m_ImageUrl), _
          "url", fullNavUrl, _
          "target", m_Target)
    End Function

    ''' <summary>
    ''' Emits only direct children, and a node with none yields "[]".
    ''' </summary>
    Public Function ToJSON(ByVal mapper As IMenuMapper) As String
        If Not HasChildren() Then
            Return "[]"
        End If
        Dim jsList As New List(Of String)
        For Each child As MenuNode In m_Nodes
            jsList.Add(child.ToJsObject(mapper))
        Next
        Return "[ " & StringHelper.Join(", ", jsList) & " ]"
    End Function

    ''' <summary>
    ''' Prunes post-order: a branch is cropped first and kept only if children remain, and its own
    ''' ObjectName is not checked. A leaf is kept when it has no ObjectName or the mapper enables
    ''' it, so a branch whose leaves are all denied is dropped.
    ''' </summary>
    Public Sub Crop(ByVal mapper As IMenuMapper)
        If Not HasChildren() Then
            Return
        End If
        Dim newNodes As New List(Of MenuNode)
        For Each child As MenuNode In m_Nodes
            If child.HasChildren() Then
                child.Crop(mapper)
                If child.HasChildren() Then
                    newNodes.Add(child)
                End If
            ElseIf StringHelper.Nihil(child.ObjectName, False) OrElse mapper.ShouldEnable(child.ObjectName) Then
                newNodes.Add(child)
            End If
        Next
        m_Nodes = newNodes.ToArray()
    End Sub

    Public Shared Function Load(ByVal str As String) As MenuNode
        Using reader As New StringReader(str)
            Return Load(reader)
        End Using
    End Function

    ''' <summary>
    ''' The input must have a "Menu" root element matching the XmlRoot attribute, or deserialization
    ''' throws.
    ''' </summary>
    Public Shared Function Load(ByVal reader As TextReader) As MenuNode
        Dim ser As New XmlSerializer(GetType(MenuNode))
        Return DirectCast(ser.Deserialize(reader), MenuNode)
    End Function
End Class
End Namespace
