Option Strict On
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls

    ''' <summary>
    ''' Draw stores the inputs, DrawLegend builds mLegend, and the returned image belongs to the
    ''' caller. Colour and description arrays are kept by reference, not copied.
    ''' </summary>
    Public MustInherit Class LegendBase
        Protected mWidth As Integer
        Protected mHeight As Integer
        Protected mFont As Font
        Protected mColorArray() As Color
        Protected mDescriptionArray() As String
        'the image to hold the legend
        Protected mLegend As Image = Nothing
        Protected g As Graphics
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

        Public Function Draw(ByVal Width As Integer, ByVal Height As Integer, ByVal Font As Font, ByVal Colors() As Color, ByVal Descriptions() As String) As Image
            Me.Width = Width
            Me.Height = Height
            mColorArray = Colors
            mDescriptionArray = Descriptions
            mFont = Font

            DrawLegend()
            Return mLegend
        End Function

        Protected MustOverride Sub DrawLegend()
    End Class

    ''' <summary>
    ''' Lists each description next to a colour swatch in columns of the requested height. Items
    ''' that do not fit in one column spill into further columns placed side by side, so the result
    ''' can be wider than Width.
    ''' </summary>
    Public Class SimpleLegend
        Inherits LegendBase
        'This class requires all initializations from the users
        'Also it requires the Width and Height for performing calculations before drawing the legend

        'some variables to hold calculation data for no auto division
        Protected mDrawInterval As Integer  'break between two legends
        Protected mCols As Integer
        Protected mRows As Integer
        Protected topMargin As Integer = 5

        Protected Overrides Sub DrawLegend()

            'Create the image on which the legend will be drawn
            mLegend = New Bitmap(mWidth, mHeight)
            g = Graphics.FromImage(mLegend)
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' An empty description array throws here, because the line height is measured from the
            ' first entry.
            PerformCalculations()
            ' RowCount is a zero-based last index, so a full column holds RowCount + 1 items.
            Dim RowCount As Integer = GetPossibleRowCount()
            If RowCount >= mDescriptionArray.Length Then
                'all legends can fit in the provided space
                Dim LegendImage As Image
                LegendImage = GetPartialLegendImage(0, mDescriptionArray.Length - 1)
                mLegend.Dispose()
                g.Dispose()
                mLegend = Nothing
                g = Nothing
                mLegend = LegendImage
                Exit Sub
            End If

            Dim ImageList As New ArrayList
            Dim s, e As Integer 'start and end
            s = 0
            ' Each column covers s to s + RowCount. With RowCount 10 and 25 items, the columns are
            ' 0-10, 11-21 and 22-24.
            e = s + RowCount

            Dim StillRemaining As Boolean = True
            While StillRemaining
                ImageList.Add(GetPartialLegendImage(s, e))

                If e = mDescriptionArray.Length - 1 Then
                    StillRemaining = False
                End If
                If StillRemaining Then
                    'the next column starts with the legend after the last one drawn
                    s = e + 1

                    e = e + RowCount + 1
                    ' The last column is cut short at the final item, and reaching that item ends
                    ' the loop.
                    If e >= mDescriptionArray.Length Then
                        e = mDescriptionArray.Length - 1
                    End If
                    If s >= mDescriptionArray.Length Then
                        s = mDescriptionArray.Length - 1
                    End If
                End If
            End While 'End While StillRemaining

            'happens only if there are more legends remaining
            mLegend.Dispose()
            g.Dispose()
            Dim Width As Integer = 0
            For Each Img As Image In ImageList
                Width = Width + Img.Width
            Next

            ' The final legend is as wide as all columns together and as tall as the requested
            ' height.
            mLegend = New Bitmap(Width, mHeight)
            g = Graphics.FromImage(mLegend)

            Dim Sum As Integer = 0
            For Each Img As Image In ImageList
                g.DrawImage(Img, Sum, 0)
                Sum = Sum + Img.Width
                Img.Dispose()
                Img = Nothing
            Next

            ImageList.Clear()
            g.Dispose()
            g = Nothing

        End Sub

        ''' <summary>
        ''' Column width is the widest text plus 5 pixels of margin and 10 for the swatch. The local
        ''' g shadows the field, but GetLargestWidth measures with the field g, so the field must
        ''' still be open when this runs.
        ''' </summary>
        Protected Function GetPartialLegendImage(ByVal StartIndex As Integer, ByVal EndIndex As Integer) As Image
            Dim i As Integer
            Dim g As Graphics
            Dim extraSpace As Integer = 10
            Dim marginSpace As Integer = 5
            Dim Image As New Bitmap(GetLargestWidth(StartIndex, EndIndex) + extraSpace + marginSpace, mHeight)
            g = Graphics.FromImage(Image)
            Dim Brush As New SolidBrush(Color.White)
            Dim gap As Integer = topMargin 'the starting top

            For i = StartIndex To EndIndex
                ' Colours repeat by index, as in the bar chart.
                Brush.Color = mColorArray(i Mod mColorArray.Length)
                ' The swatch is a square half a line high, rounded to nearest. A 16-pixel line
                ' gives 8, and a 17-pixel line also gives 8 because 8.5 rounds to even.
                g.FillRectangle(Brush, marginSpace, gap + 3, Convert.ToInt32(mDrawInterval / 2), Convert.ToInt32(mDrawInterval / 2))
                'send a legend item
                Brush.Color = Color.Black
                g.DrawString(mDescriptionArray(i), mFont, Brush, marginSpace + extraSpace, gap)
                gap = gap + mDrawInterval
            Next

            Brush.Dispose()
            g.Dispose()
            Brush = Nothing
            g = Nothing
            Return Image
        End Function

        Protected Sub PerformCalculations()
            'One Legend Height is equal to font height
            Dim tempSize As SizeF = g.MeasureString(mDescriptionArray(0), mFont)
            mDrawInterval = Convert.ToInt32(tempSize.Height)
            mRows = Convert.ToInt32(mHeight / mDrawInterval)
            mCols = Convert.ToInt32(Math.Ceiling(mDescriptionArray.Length / mRows))

        End Sub

        Protected Function CheckMax(ByVal size As SizeF, ByVal MaxLength As Integer) As Integer
            If size.Width > MaxLength Then
                Return Convert.ToInt32(size.Width)
            Else
                Return MaxLength
            End If
        End Function

        ''' <summary>
        ''' Counts lines of mDrawInterval that fit after a 10-pixel start, then subtracts one. With
        ''' height 200 and a 16-pixel line, 11 steps fit, so it returns 10. A legend lower than two
        ''' lines still takes one item a column (0), so DrawLegend's columns reach the last item.
        ''' </summary>
        Protected Function GetPossibleRowCount() As Integer
            Dim i As Integer = 10
            Dim Count As Integer = 0
            While i < mHeight
                i = i + mDrawInterval
                Count = Count + 1
            End While

            If i > mHeight Then
                i = i - mDrawInterval
                Count = Count - 1
            End If
            Return Math.Max(0, Count - 1) '- 1 because there's need to count title also and also begin counting from 0
        End Function

        ''' <summary>
        ''' Returns the widest measured text from StartIndex to EndIndex, rounded to whole pixels.
        ''' StartIndex must be a valid index even when EndIndex is smaller.
        ''' </summary>
        Protected Function GetLargestWidth(ByVal StartIndex As Integer, ByVal EndIndex As Integer) As Integer
            Dim Width As Integer = Convert.ToInt32(g.MeasureString(mDescriptionArray(StartIndex), mFont).Width)
            Dim i As Integer
            Dim tWidth As Integer

            For i = StartIndex + 1 To EndIndex
                tWidth = Convert.ToInt32(g.MeasureString(mDescriptionArray(i), mFont).Width)
                If Width < tWidth Then
                    Width = tWidth
                End If
            Next

            Return Width
        End Function
    End Class
End Namespace
