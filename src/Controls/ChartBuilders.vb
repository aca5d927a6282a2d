' Builds a whole chart image step by step on one bitmap and one Graphics made in the Builder
' constructor. The bar builders draw a SimpleBackGround scale, scale the values to the drawing
' height and paste one image per value from the BarBase renderer that the derived constructor
' chooses. The pie builder passes the values to Pie3D. Both then rebuild the bitmap wider to hold
' a SimpleLegend on the right. The background must come first because bar placement reads its
' margin and top value, and the legend must come last because it disposes the Graphics.
Option Strict On
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic

Namespace Controls
#Region " Builder Abstract class "

    Public MustInherit Class Builder
        Implements IDisposable

        Protected Chart As Image
        Protected g As Graphics
        Protected mWidth As Integer
        Protected mHeight As Integer

        ''' <summary>
        ''' The sizes go through the property setters, so a negative size throws before any bitmap
        ''' is made.
        ''' </summary>
        Public Sub New(ByVal Width As Integer, ByVal Height As Integer)
            Me.Width = Width
            Me.Height = Height

            Chart = New Bitmap(mWidth, mHeight)
            g = Graphics.FromImage(Chart)

        End Sub

        ''' <summary>
        ''' Returns the live bitmap, not a copy. After BuildLegend this is the widened image, while
        ''' Width still reports the size from before the legend.
        ''' </summary>
        Public Function GetChart() As Image
            Return Chart
        End Function

        ''' <summary>
        ''' Only the Graphics is released; Chart is left alone so an image taken from GetChart stays
        ''' usable.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            g.Dispose()
            g = Nothing
        End Sub

        Public MustOverride Sub BuildBackGround(ByVal Font As Drawing.Font, ByVal valueArray As Integer())
        Public MustOverride Sub BuildChart(ByVal valueArray As Integer(), ByVal colorArray As Color())
        Public MustOverride Sub BuildLegend(ByVal Font As Drawing.Font, ByVal descriptionArray As String(), ByVal colorArray As Color())

        Public MustOverride Sub Build(ByVal Font As Drawing.Font, ByVal valueArray As Integer(), ByVal descriptionArray As String(), ByVal colorArray As Color())

        Public Property Height() As Integer
            Get
                Return mHeight
            End Get
            Set(ByVal Value As Integer)
                If Value < 0 Then
                    Throw New ArgumentException("Height can not be less then zero")
                End If
                mHeight = Value
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return mWidth
            End Get
            Set(ByVal Value As Integer)
                If Value < 0 Then
                    Throw New ArgumentException("Width can not be less then zero")
                End If
                mWidth = Value
            End Set
        End Property
    End Class

#End Region

#Region "Classic Bar 3D Builder"
    ''' <summary>
    ''' This Class will will generate a 3D Bar Chart Image
    '''  Use ChartBuilder.GetChart to get the chart after calling the builder functions
    '''   1.Build 2.BuildBackGround
    '''   then 3. BuildChart followed by 4. BuildLegend ‘in that order
    ''' </summary>
    Public Class BarChart3DBuilder
        Inherits Builder

        ''' <summary>
        ''' The baseline where every bar's bottom sits, set by CalculateBarWidth to mHeight -
        ''' topMargin.
        ''' </summary>
        Protected barY As Integer = 0
        Protected barWidth As Integer = 20
        Protected barHeight As Integer = 0
        ''' <summary>
        ''' Holds the caller's own array, so scaling and the minimum clamp rewrite the caller's
        ''' values in place.
        ''' </summary>
        Protected mValueArray() As Integer
        Protected mBar As BarBase
        Protected mLegend As LegendBase
        Protected mBackGround As SimpleBackGround
        Protected startBars As Integer
        Protected startLegend As Integer
        Protected topMargin As Integer = 5
        Protected bottomMargin As Integer
        ''' <summary>
        ''' Copied from the background so the bars share its scale; it stays 0 until BuildBackGround
        ''' runs.
        ''' </summary>
        Protected topValue As Integer = 0
        Protected leftMargin As Integer = 20


        Public Property Bar() As BarBase
            Get
                Return mBar
            End Get
            Set(ByVal Value As BarBase)
                mBar = Value
            End Set
        End Property

        '=============================Public Functions ==================================
        Sub New(ByVal Width As Integer, ByVal Height As Integer)
            MyBase.New(Width, Height)

            'make the entire Chart background white.
            'this will avoid any transparency css to be transferred to the png image
            g.FillRectangle(Brushes.White, 0, 0, Chart.Width, Chart.Height)
            Initialize()

            ' Default renderer; the derived builder constructors replace it after this constructor
            ' returns.
            mBar = New Bar3D
            mLegend = New SimpleLegend
        End Sub

        Public Overrides Sub BuildBackGround(ByVal Font As Drawing.Font, ByVal valueArray() As Integer)
            mBackGround = New SimpleBackGround
            Dim BG As Image
            ' The background covers the whole chart; its TopValue is read straight away for
            ' ApplyPercentage.
            BG = mBackGround.Draw(mWidth, mHeight, Font, valueArray)
            topValue = mBackGround.TopValue
            g.DrawImage(BG, 0, 0)
            BG.Dispose()
            BG = Nothing
        End Sub

        Public Overrides Sub BuildChart(ByVal valueArray() As Integer, ByVal colorArray() As Color)
            Dim Bar As Image
            Dim i As Integer
            ' Bars start two pixels right of the background's margin; if BuildBackGround has not
            ' run, mBackGround is Nothing and this line throws.
            Dim start As Integer = mBackGround.LeftMargin + 2
            mValueArray = valueArray

            ' Must precede ApplyPercentage, which scales against the barHeight set here.
            CalculateBarWidth()
            ApplyPercentage()

            For i = 0 To mValueArray.Length - 1
                ' Colors repeat when there are fewer colors than values; an empty color array
                ' makes Mod throw DivideByZeroException.
                mBar.BarColor = colorArray(i Mod colorArray.Length)
                ' Scaled heights under 15 are raised to 15 so zero or negative values still show a
                ' bar; the raised height also decides its position.
                If mValueArray(i) < 15 Then
                    mValueArray(i) = 15
                End If
                Bar = mBar.Draw(barWidth, mValueArray(i))
                ' Each bar image is mValueArray(i) tall, so drawing it at barY minus that height
                ' puts every bar's bottom on the same baseline.
                g.DrawImage(Bar, start, barY - mValueArray(i))
                start = start + barWidth + 1 'add 1 to maintain gap between two bars
                Bar.Dispose()
                Bar = Nothing
            Next
        End Sub


        Public Overrides Sub BuildLegend(ByVal Font As Drawing.Font, ByVal descriptionArray() As String, ByVal colorArray() As Color)
            Dim Legend As Image
            ' Width 1 is only a starting value; SimpleLegend returns an image as wide as its text
            ' columns need, and that width sizes the new chart.
            Legend = mLegend.Draw(1, mHeight, Font, colorArray, descriptionArray)
            startLegend = mWidth

            Dim OldImage As Image = Chart
            ' Adds the legend width plus a 5-pixel gap; a 400-wide chart with an 80-wide legend
            ' becomes 485 wide.
            Chart = New Bitmap(mWidth + Legend.Width + 5, mHeight)

            g.Dispose()
            g = Graphics.FromImage(Chart)
            ' Cleared to white so the gap and any area under the legend are not transparent.
            g.Clear(Color.White)

            g.DrawImage(OldImage, 0, 0)
            g.DrawImage(Legend, mWidth + 5, 0)

            ' g is not recreated, so no drawing call may follow BuildLegend.
            g.Dispose()
            OldImage.Dispose()
            Legend.Dispose()
            Legend = Nothing
        End Sub

        Public Overrides Sub Build(ByVal Font As Drawing.Font, ByVal valueArray() As Integer, ByVal descriptionArray() As String, ByVal colorArray() As Color)
            BuildBackGround(Font, valueArray)
            BuildChart(valueArray, colorArray)
            BuildLegend(Font, descriptionArray, colorArray)
        End Sub

        '=============================Protected Functions ==================================
        Protected Sub Initialize()
        End Sub

        Protected Sub CalculateBarWidth()
            Dim length As Integer = mValueArray.Length
            ' Subtracting the count leaves one pixel per bar for the gaps added in BuildChart:
            ' width 400, margin 30 and five values give (400 - 30 - 5) / 5 = 73. An empty array
            ' divides by zero, giving infinity, and Convert.ToInt32 throws.
            barWidth = Convert.ToInt32(Math.Floor((mWidth - mBackGround.LeftMargin - length) / length))
            barY = mHeight - topMargin 'this is the base for the bars
            barHeight = barY
        End Sub

        ''' <summary>
        ''' percent times scaling equals barHeight / topValue, so each value becomes floor(value *
        ''' barHeight / topValue) - topMargin. Height 205 gives barHeight 200; with Max 50 and
        ''' topValue 100, a value of 40 gives floor(40 * 4 * 0.5) - 5 = 75. If Max or topValue is 0,
        ''' every value becomes -5, which BuildChart raises to 15.
        ''' </summary>
        Protected Sub ApplyPercentage()
            Dim i As Integer
            Dim Max As Integer = FindMax()
            Dim percent, scaling As Double

            If Max = 0 Then
                percent = 0
            Else
                percent = barHeight / Max
            End If

            If topValue = 0 Then
                scaling = 0
            Else
                scaling = Max / topValue
            End If

            For i = 0 To mValueArray.Length - 1
                mValueArray(i) = Convert.ToInt32(Math.Floor(mValueArray(i) * percent * scaling)) - topMargin
            Next

        End Sub

        ''' <summary>
        ''' Reads index 0 unchecked, so it needs at least one value.
        ''' </summary>
        Protected Function FindMax() As Integer
            Dim i As Integer
            Dim maxValue As Integer = mValueArray(0)
            For i = 1 To mValueArray.Length - 1
                If mValueArray(i) > maxValue Then
                    maxValue = mValueArray(i)
                End If
            Next
            Return maxValue
        End Function

    End Class

    Public Class BarChart3DGradientBuilder
        Inherits BarChart3DBuilder

        ''' <summary>
        ''' MyBase.New has already installed Bar3D and SimpleLegend; only the bar renderer changes
        ''' here.
        ''' </summary>
        Sub New(ByVal Width As Integer, ByVal Height As Integer)
            MyBase.New(Width, Height)
            Initialize()
            mBar = New Bar3DGradient
        End Sub

    End Class
#End Region

#Region "Cylinder style bar chart"

    Public Class CylinderChartBuilder
        Inherits BarChart3DBuilder

        Sub New(ByVal Width As Integer, ByVal Height As Integer)
            MyBase.New(Width, Height)
            ' Same base setup; only the renderer becomes a solid cylinder.
            Initialize()
            mBar = New BarCylinder
        End Sub

    End Class

    Public Class CylinderChartGradientBuilder
        Inherits BarChart3DBuilder

        Sub New(ByVal Width As Integer, ByVal Height As Integer)
            MyBase.New(Width, Height)
            ' Same base setup; only the renderer becomes a gradient cylinder.
            Initialize()
            mBar = New BarCylinderGradient
        End Sub

    End Class

#End Region

#Region "Classic 3D Pie Chart"
    ''' <summary>
    ''' This Class will will generate a 3D Pie Chart Image
    '''  Use ChartBuilder.GetChart to get the chart after calling the builder functions
    '''   1.Build 2.BuildBackGround
    '''   then 3. BuildChart followed by 4. BuildLegend ‘in that order
    ''' </summary>
    Public Class PieChart3DBuilder
        Inherits Builder

        Protected mLegend As LegendBase
        Protected topMargin As Integer = 10
        Protected startLegend As Integer = 300
        ''' <summary>
        ''' Passed to Pie3D.Draw as the depth; overwritten at draw time when AutoCalculateThickness
        ''' is on.
        ''' </summary>
        Protected mThickness As Integer = 20
        Protected mAutoCalculateThickness As Boolean = False

        '---------Pie3D can Recalculate It's thickness based on Width of Height
        '---- if AutoCalculateThickness is false, class uses the Thickness set
        '------- else auto calculates
        '-----------Now auto Thickness helps to automatically maintain a decent 
        '-------- layout so developer does not have to set Thickness depending on height or width

        Public Property AutoCalculateThickness() As Boolean
            Get
                Return mAutoCalculateThickness
            End Get
            Set(ByVal Value As Boolean)
                mAutoCalculateThickness = Value
            End Set
        End Property

        Public Property Thickness() As Integer
            Get
                Return mThickness
            End Get
            Set(ByVal Value As Integer)
                mThickness = Value
            End Set
        End Property

        '=============================Public Functions ==================================
        Sub New(ByVal Width As Integer, ByVal Height As Integer)
            MyBase.New(Width, Height)

            'make the entire Chart background white.
            'this will avoid any transparency css to be transferred to the png image
            g.FillRectangle(Brushes.White, 0, 0, Chart.Width, Chart.Height)
            Initialize()
            mLegend = New SimpleLegend
        End Sub

        ''' <summary>
        ''' Pies get no scale, so the chart keeps the white fill from the constructor under the pie.
        ''' </summary>
        Public Overrides Sub BuildBackGround(ByVal Font As Drawing.Font, ByVal valueArray() As Integer)
        End Sub

        Public Overrides Sub BuildChart(ByVal valueArray() As Integer, ByVal colorArray() As Color)
            Dim Pie As Image
            Dim mPie As New Pie3D

            If mAutoCalculateThickness Then
                ' Thickness grows with both sides: height 200 and width 300 give 20 + 30 = 50;
                ' CInt rounds half to even.
                mThickness = CInt((mHeight / 10) + (mWidth / 10))
            End If

            ' The pie is drawn at the builder's full size from the top-left corner.
            Pie = mPie.Draw(valueArray, colorArray, Width, Height, mThickness)
            g.DrawImage(Pie, 0, 0)
            Pie.Dispose()
            Pie = Nothing
        End Sub


        ''' <summary>
        ''' Widens the chart exactly as BarChart3DBuilder.BuildLegend does and disposes g at the
        ''' end, so this call must be last.
        ''' </summary>
        Public Overrides Sub BuildLegend(ByVal Font As Drawing.Font, ByVal descriptionArray() As String, ByVal colorArray() As Color)
            Dim Legend As Image
            Legend = mLegend.Draw(1, mHeight, Font, colorArray, descriptionArray)
            startLegend = mWidth

            Dim OldImage As Image = Chart
            Chart = New Bitmap(mWidth + Legend.Width + 5, mHeight)

            g.Dispose()
            g = Graphics.FromImage(Chart)
            g.Clear(Color.White)

            g.DrawImage(OldImage, 0, 0)
            g.DrawImage(Legend, mWidth + 5, 0)

            g.Dispose()
            OldImage.Dispose()
            Legend.Dispose()
            Legend = Nothing
        End Sub

        Public Overrides Sub Build(ByVal Font As Drawing.Font, ByVal valueArray() As Integer, ByVal descriptionArray() As String, ByVal colorArray() As Color)
            BuildBackGround(Font, valueArray)
            BuildChart(valueArray, colorArray)
            BuildLegend(Font, descriptionArray, colorArray)
        End Sub

        '=============================Protected Functions ==================================
        Protected Sub Initialize()
        End Sub

    End Class

#End Region

End Namespace
