' Draws one bar as an upright cylinder in a bitmap the size passed to Draw. The ellipse height is
' a third of the width. BarCylinder paints the bottom ellipse, the body rectangle and two edge
' lines, and paints the top ellipse last so the lid lies over the body. BarCylinderGradient
' repeats that geometry with a horizontal bar-color-to-black gradient on the bottom and body, a
' diagonal one on the lid, and no outlines.
Option Strict On
Imports System.Drawing
Imports System.Drawing.Drawing2D

'Now mHeight holds the Height of the Cylinder and 
'not the Height of the Bar (which is not possible in 
'2D as Width and height are same

Namespace Controls
    Public Class BarCylinder
        Inherits BarBase

        Protected ellipseHeight As Integer
        Protected mainBarHeight As Integer

        Protected Overrides Sub DrawBar()

            Dim Brush As SolidBrush
            Dim Pen As Pen
            'draw 3D Bar
            PerformCalculations()
            mBar = New Bitmap(mWidth, mHeight)
            Dim g As Graphics
            g = Graphics.FromImage(mBar)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Brush = New SolidBrush(mBarColor)
            Pen = New Pen(Color.Black)

            'bottom Ellipse
            g.FillEllipse(Brush, 0, mHeight - ellipseHeight - 1, mWidth - 1, ellipseHeight)
            g.DrawEllipse(Pen, 0, mHeight - ellipseHeight - 1, mWidth - 1, ellipseHeight)

            'Side of bar
            g.FillRectangle(Brush, 0, Convert.ToInt32(ellipseHeight / 2), mWidth, mHeight - ellipseHeight)
            ' The edge lines run from the lid's midline to the bottom ellipse's midline, y 5 to 94
            ' in the example.
            g.DrawLine(Pen, 0, Convert.ToInt32(ellipseHeight / 2), 0, mHeight - ellipseHeight + Convert.ToInt32(ellipseHeight / 2) - 1)
            g.DrawLine(Pen, mWidth - 1, Convert.ToInt32(ellipseHeight / 2), mWidth - 1, mHeight - ellipseHeight + Convert.ToInt32(ellipseHeight / 2) - 1)

            'Top Ellipse
            g.FillEllipse(Brush, 0, 0, mWidth - 1, ellipseHeight)
            g.DrawEllipse(Pen, 0, 0, mWidth - 1, ellipseHeight)

            Brush.Dispose()
            Pen.Dispose()
            g.Dispose()

            Brush = Nothing
            Pen = Nothing
            g = Nothing


        End Sub

        Protected Sub PerformCalculations()
            ' Rounds half to even: width 30 gives 10, width 20 gives 7 (from 6.67).
            ellipseHeight = Convert.ToInt32(mWidth / 3)
            mainBarHeight = mHeight - ellipseHeight
        End Sub
    End Class

    Public Class BarCylinderGradient
        Inherits BarCylinder

        ''' <summary>
        ''' Replaces BarCylinder.DrawBar, using the same PerformCalculations geometry with gradient
        ''' fills.
        ''' </summary>
        Protected Overloads Overrides Sub DrawBar()

            Dim LGBrush As LinearGradientBrush
            'draw 3D Bar
            PerformCalculations()
            mBar = New Bitmap(mWidth, mHeight)
            Dim g As Graphics
            g = Graphics.FromImage(mBar)
            g.SmoothingMode = SmoothingMode.AntiAlias
            '----------Gradient Change here
            Dim GradientRect As New Rectangle(0, 0, mWidth, 1)
            LGBrush = New LinearGradientBrush(GradientRect, mBarColor, Color.Black, LinearGradientMode.Horizontal)

            'bottom Ellipse
            g.FillEllipse(LGBrush, 0, mHeight - ellipseHeight - 1, mWidth - 1, ellipseHeight)

            'Side of bar
            g.FillRectangle(LGBrush, 0, Convert.ToInt32(ellipseHeight / 2), mWidth, mHeight - ellipseHeight)
            '----------Gradient Change Here
            Dim GradientRect2 As New Rectangle(0, 0, mWidth, ellipseHeight)
            LGBrush.Dispose()
            ' This brush covers the lid's own box, mWidth by ellipseHeight, so the lid shades from
            ' the bar color at its top-left to black at its bottom-right.
            LGBrush = New LinearGradientBrush(GradientRect2, mBarColor, Color.Black, LinearGradientMode.ForwardDiagonal)
            'Top Ellipse
            g.FillEllipse(LGBrush, 0, 0, mWidth - 1, ellipseHeight)
            LGBrush.Dispose()
            g.Dispose()
            LGBrush = Nothing
            g = Nothing



        End Sub
    End Class

End Namespace
