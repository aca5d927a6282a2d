' Draws one bar of a bar chart as a pseudo-3D block in a new bitmap sized by BarBase.Draw.
' PerformCalculations splits the width into a two-thirds face and a one-third depth, and DrawBar
' builds a top parallelogram, a left face rectangle and a slanted right quadrilateral from those
' numbers. Bar3D fills them in the bar color and outlines them in black. Bar3DGradient keeps the
' same points but fills the face and right part with a bar-color-to-black gradient and draws no
' outlines.
Option Strict On
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
    Public Class Bar3D
        Inherits BarBase

        'This Class inherits from Bar Purely to build a Classic 3D Bar

        Protected mainBarWidth As Integer
        ''' <summary>
        ''' Doubles as the depth offset: the top rises by this many pixels and the right part slants
        ''' by it.
        ''' </summary>
        Protected sideBarWidth As Integer
        Protected mainBarHeight As Integer

        Protected Overrides Sub DrawBar()

            Dim Pen As Pen
            Dim Brush As SolidBrush

            'draw 3D Bar
            PerformCalculations()
            Brush = New SolidBrush(mBarColor)
            ' A new bitmap is made on every call and handed out through Draw; the chart builder
            ' disposes each one after pasting it.
            mBar = New Bitmap(mWidth, mHeight)
            Dim g As Graphics
            g = Graphics.FromImage(mBar)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Pen = New Pen(Color.Black)

            'Top of Bar
            Dim Points(3) As Point
            ' The top's lower edge runs from (0, sideBarWidth) to (mainBarWidth, sideBarWidth),
            ' which is exactly the upper edge of the face rectangle drawn next.
            Points(0).X = sideBarWidth
            Points(0).Y = 0
            Points(1).X = mWidth
            Points(1).Y = 0
            Points(2).X = mainBarWidth
            Points(2).Y = sideBarWidth
            Points(3).X = 0
            Points(3).Y = sideBarWidth
            g.FillPolygon(Brush, Points)
            g.DrawPolygon(Pen, Points)

            'Side of bar
            g.FillRectangle(Brush, 0, sideBarWidth, mainBarWidth, mainBarHeight - 1)
            g.DrawRectangle(Pen, 0, sideBarWidth, mainBarWidth, mainBarHeight - 1)

            'Front of bar
            Points(0).X = mainBarWidth
            Points(0).Y = sideBarWidth

            ' mWidth - 1 is the last pixel column, so the right outline stays inside the bitmap.
            Points(1).X = mWidth - 1
            Points(1).Y = 0

            Points(2).X = mWidth - 1
            ' With width 30 and height 100 the corners are (20,10), (29,0), (29,90) and (20,100),
            ' giving the slanted depth edges.
            Points(2).Y = mHeight - sideBarWidth

            Points(3).X = mainBarWidth
            Points(3).Y = mHeight
            g.FillPolygon(Brush, Points)
            g.DrawPolygon(Pen, Points)


            Pen.Dispose()
            Brush.Dispose()
            g.Dispose()

            g = Nothing
            Pen = Nothing
            Brush = Nothing
            Points = Nothing

        End Sub

        Protected Sub PerformCalculations()
            ' Convert.ToInt32 rounds to nearest with ties to even: width 30 gives 20 and 10, and
            ' width 20 gives 13 (from 13.33) and 7 (from 6.67).
            mainBarWidth = Convert.ToInt32(mWidth * 2 / 3)
            sideBarWidth = Convert.ToInt32(mWidth * 1 / 3)
            ' The height left under the top; width 30 and height 100 leave 90.
            mainBarHeight = mHeight - sideBarWidth
        End Sub
    End Class

    Public Class Bar3DGradient
        Inherits Bar3D

        Protected Overloads Overrides Sub DrawBar()

            Dim Brush As SolidBrush
            Dim LGBrush As LinearGradientBrush
            'draw 3D Bar
            PerformCalculations()
            mBar = New Bitmap(mWidth, mHeight)
            Dim g As Graphics
            g = Graphics.FromImage(mBar)
            g.SmoothingMode = SmoothingMode.AntiAlias

            'Top of Bar
            Dim Points(3) As Point
            Points(0).X = sideBarWidth
            Points(0).Y = 0
            Points(1).X = mWidth
            Points(1).Y = 0
            Points(2).X = mainBarWidth
            Points(2).Y = sideBarWidth
            Points(3).X = 0
            Points(3).Y = sideBarWidth
            Brush = New SolidBrush(mBarColor)
            ' The top keeps the solid bar color; here no black outline is drawn on any part.
            g.FillPolygon(Brush, Points)
            '---------Gradient Change here
            Dim GradientRect As New Rectangle(0, 0, mWidth, 1)
            ' The gradient spans x 0 to mWidth, so the left edge gets the bar color and the right
            ' edge black; in horizontal mode the color depends only on x, so the one-pixel height
            ' does not limit it.
            LGBrush = New LinearGradientBrush(GradientRect, mBarColor, Color.Black, LinearGradientMode.Horizontal)

            'Side of bar
            g.FillRectangle(LGBrush, 0, sideBarWidth, mainBarWidth, mainBarHeight - 1)

            'Front of bar
            Points(0).X = mainBarWidth
            Points(0).Y = sideBarWidth

            Points(1).X = mWidth - 1
            Points(1).Y = 0

            Points(2).X = mWidth - 1
            Points(2).Y = mHeight - sideBarWidth

            Points(3).X = mainBarWidth
            Points(3).Y = mHeight
            ' The same brush is reused, so the right part continues the gradient from mainBarWidth
            ' to the edge instead of restarting it.
            g.FillPolygon(LGBrush, Points)
            Brush.Dispose()
            LGBrush.Dispose()
            g.Dispose()

            Brush = Nothing
            LGBrush = Nothing
            g = Nothing
            Points = Nothing
        End Sub
    End Class

End Namespace
