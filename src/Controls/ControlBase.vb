' Provides the ASP.NET server control base that turns a DataView into a chart image file and
' renders an img tag pointing to it. Render gets the image from the derived GetChartImage, saves
' it as a JPEG under a GUID name in PhysicalPath, and writes VirtualPath plus that name as the
' source. With ViewState on, a name already held is reused without drawing again, and the name is
' written to ViewState after rendering. Files in the folder older than DeleteAfterMinutes can be
' removed after each render.
Option Strict On
Imports System.Drawing
Imports System.ComponentModel

Namespace Controls

    Public MustInherit Class ControlBase
        Inherits System.Web.UI.WebControls.WebControl

        'Property variables
        Protected m_physicalPath As String = "c:\inetpub\wwwroot\EnterpriseChartTest\"
        Protected m_virtualPath As String = "http://localhost/EnterpriseChartTest/"
        ''' <summary>
        ''' While this is Nothing, Render writes nothing at all, not even the outer tag.
        ''' </summary>
        Protected m_ds As DataView = Nothing
        Protected m_dataTextField As String = Nothing
        Protected m_dataValueField As String = Nothing
        ''' <summary>
        ''' One slot, set to blue by the constructor; Colors replaces the whole array.
        ''' </summary>
        Protected m_colorArray(0) As Color
        Protected m_font As New Font(Drawing.FontFamily.GenericSansSerif, 10)
        Protected m_width As Integer = 200
        Protected m_height As Integer = 200
        Protected m_builder As Builder
        Protected m_autoDelete As Boolean = False
        ''' <summary>
        ''' Compared with a file's age in fractional minutes; only ages strictly greater are
        ''' deleted.
        ''' </summary>
        Protected m_deleteAfterMinutes As Long = 60
        ''' <summary>
        ''' Empty until a render draws an image; it then holds the GUID file name that later renders
        ''' reuse while ViewState is on.
        ''' </summary>
        Protected m_imageName As String = ""

        Public Sub New()
            'Default color of chart
            m_colorArray(0) = Color.Blue
        End Sub

        ''' <summary>
        ''' Joined to the file name by plain concatenation, so it needs a trailing path separator.
        ''' </summary>
        <Description("The physical path where the chart image will be stored")> _
        <DefaultValue("c:\inetpub\wwwroot\EnterpriseChartTest\")> _
         Public Property PhysicalPath() As String
            Get
                Return m_physicalPath
            End Get
            Set(ByVal Value As String)
                m_physicalPath = Value
            End Set
        End Property

        ''' <summary>
        ''' Also concatenated directly, so it needs a trailing slash and must serve the same folder
        ''' as PhysicalPath.
        ''' </summary>
        <Description("The http path which will be appended with the generated image name for displaying in web pages")> _
        <DefaultValue("http://localhost/EnterpriseChartTest/")> _
        Public Property VirtualPath() As String
            Get
                Return m_virtualPath
            End Get
            Set(ByVal Value As String)
                m_virtualPath = Value
            End Set
        End Property

        <Category("Data")> _
        <Bindable(True)> _
        <Browsable(False)> _
        <Description("The data source for the chart")> _
         Public Property DataSource() As DataView
            Get
                Return m_ds
            End Get
            Set(ByVal Value As DataView)
                m_ds = Value
            End Set
        End Property

        <Bindable(True)> _
        <Category("Data")> _
        <Description("The column which will be used as value source for the chart")> _
        Public Property DataValueField() As String
            Get
                Return m_dataValueField
            End Get
            Set(ByVal Value As String)
                m_dataValueField = Value
            End Set
        End Property

        <Bindable(True)> _
        <Category("Data")> _
        <Description("The column which will be used as description source for the chart")> _
        Public Property DataTextField() As String
            Get
                Return m_dataTextField
            End Get
            Set(ByVal Value As String)
                m_dataTextField = Value
            End Set
        End Property

        <Description("The font used for legend and values")> _
        <DefaultValue(GetType(Font), "Microsoft Sans Serif, 10pt")> _
        <Category("Appearance")> _
        Public Property ChartFont() As Font
            Get
                Return m_font
            End Get
            Set(ByVal Value As Font)
                m_font = Value
            End Set
        End Property

        <Description("The colors used for drawing Bars and Pies")> _
        <Category("Appearance")> _
        <Browsable(False)> _
        Public Property Colors() As Color()
            Get
                Return m_colorArray
            End Get
            Set(ByVal Value As Color())
                m_colorArray = Value
            End Set
        End Property

        <DefaultValue(200)> _
        <Category("Layout")> _
        Public Property ImageWidth() As Integer
            Get
                Return m_width
            End Get
            Set(ByVal Value As Integer)
                m_width = Value
            End Set
        End Property

        <DefaultValue(200)> _
        <Category("Layout")> _
        Public Property ImageHeight() As Integer
            Get
                Return m_height
            End Get
            Set(ByVal Value As Integer)
                m_height = Value
            End Set
        End Property

        <DefaultValue(False)> _
        <Category("Behavior")> _
        <Description("If set to true the control will auto delete the generated images in the directory specified by PhysicalPath. The files are deleted if they are older then the time specified by DeleteAfterMinutes")> _
         Public Property AutoDeleteOldFiles() As Boolean
            Get
                Return m_autoDelete
            End Get
            Set(ByVal Value As Boolean)
                m_autoDelete = Value
            End Set
        End Property

        <DefaultValue(60L)> _
        <Category("Behavior")> _
        <Description("The time after which a created file will be deleted by the control. The deletion occurs only if AutoDeleteOldFiles is set to True")> _
        Public Property DeleteAfterMinutes() As Long
            Get
                Return m_deleteAfterMinutes
            End Get
            Set(ByVal Value As Long)
                m_deleteAfterMinutes = Value
            End Set
        End Property

        ''' <summary>
        ''' Empty before this instance has saved an image.
        ''' </summary>
        <Browsable(False)> _
        Public ReadOnly Property ImageFileName() As String
            Get
                Return m_imageName
            End Get
        End Property

        Protected Overloads Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
            If DataSource Is Nothing Then
                Exit Sub
            End If

            'If ViewState is disabled or no image has been created yet, generate a new image
            If Me.EnableViewState = False Or m_imageName = "" Then
                'An attempt has been made to do this control without ViewState 
                'and recreate the image file everytime. However the img source seems
                'to be cached in the browser. The idea of creating uniquely named files
                'works much better and eliminates the need to 
                'bring binary data across wire to maintain image state

                'The chart might have ViewState disabled, thats why not using
                'ViewState to retain chart name

                m_imageName = System.Guid.NewGuid.ToString & ".jpeg"

                'Create Chart image with random name
                Dim Image As Image
                ' A fresh image from the derived class; Render owns it and disposes it after
                ' saving.
                Image = GetChartImage()
                ' A missing or unwritable folder makes Save throw, and the exception leaves Render
                ' before any markup is written, the image disposed.
                Try
                    ' Written to PhysicalPath followed directly by the name, JPEG-encoded to match
                    ' the .jpeg extension.
                    Image.Save(m_physicalPath & m_imageName, Drawing.Imaging.ImageFormat.Jpeg)
                Finally
                    Image.Dispose()
                End Try
                Image = Nothing
            End If
            ' Writes the WebControl's own outer tag and style attributes around the img.
            MyBase.RenderBeginTag(output)
            output.WriteBeginTag("img")
            output.WriteAttribute("src", m_virtualPath & m_imageName)
            ' WriteBeginTag leaves the tag open, so the closing bracket is written after the src
            ' attribute.
            output.Write(System.Web.UI.HtmlTextWriter.TagRightChar)
            output.WriteEndTag("img")
            MyBase.RenderEndTag(output)

            ' Cleanup runs after the markup is written; an exception here leaves Render before the
            ' name reaches ViewState.
            If m_autoDelete Then
                DeleteOldFiles()
            End If

            ' With ViewState off the name is not kept, so every render draws and saves a new file.
            If Me.EnableViewState Then
                'Why to maintain state in ViewState and unnecesarily increase page weight
                'if we can just remember how the object looked in that postback
                Me.ViewState("m_imageName") = m_imageName
            End If
        End Sub

        Private Sub DeleteOldFiles()
            ' Every file in PhysicalPath counts, whatever its extension.
            Dim Files() As String = System.IO.Directory.GetFiles(m_physicalPath)
            Dim Span As New DateTime
            Dim i As Integer

            For i = 0 To Files.Length - 1
                ' Now is read for each file; with DeleteAfterMinutes 60, a file created 61 minutes
                ' ago is deleted and one created exactly 60 minutes ago is kept.
                Span = DateTime.Now
                'if file is more then n minutes old, then delete
                If Span.Subtract(System.IO.File.GetCreationTime(Files(i))).TotalMinutes > m_deleteAfterMinutes Then
                    ' If Delete throws, the loop stops and the remaining files wait for a later
                    ' render.
                    System.IO.File.Delete(Files(i))
                End If
            Next

        End Sub

        ''' <summary>
        ''' Must return a new image on each call, since Render disposes it after saving.
        ''' </summary>
        Protected MustOverride Function GetChartImage() As Image

    End Class

End Namespace
