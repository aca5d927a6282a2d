Imports System.Web.UI
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web.UI.WebControls
Imports EnterpriseClient.Metadata

Namespace Controls

    ''' <summary>
    ''' Draws the bound rows as a 3D pie, one slice per row, with labels from the text field and
    ''' sizes from the value field.
    ''' </summary>
    <ToolboxData("<{0}:PieChart runat=server></{0}:PieChart>")> _
    Public Class PieChart
        Inherits ControlBase

        Private mThickness As Integer = 20
        Private mAutoCalculateThickness As Boolean = False
        Private cBuilder As PieChart3DBuilder

        <DefaultValue(20), Description("The thickness of the pie"), Category("Appearance")> _
        Public Property Thickness() As Integer
            Get
                Return mThickness
            End Get

            Set(ByVal Value As Integer)
                mThickness = Value
            End Set
        End Property

        <DefaultValue(False), Category("Behavior"), _
            Description("Autocalculate thickness based on the width and height of the chart")> _
        Public Property AutoCalculateThickness() As Boolean
            Get
                Return mAutoCalculateThickness
            End Get

            Set(ByVal Value As Boolean)
                mAutoCalculateThickness = Value
            End Set
        End Property


        Protected Overrides Function GetChartImage() As System.Drawing.Image

            Dim ix As Integer
            Dim ValuesArray As Integer()
            Dim NameArray As String()


            ' fill in data values and names
            ReDim NameArray(m_ds.Count - 1)
            For ix = 0 To NameArray.Length - 1
                NameArray(ix) = m_ds(ix)(m_dataTextField).ToString()
            Next ix


            ReDim ValuesArray(m_ds.Count - 1)
            For ix = 0 To ValuesArray.Length - 1
                ' A DBNull value becomes a zero-sized slice. Other values must convert to Int32,
                ' so fractions are rounded and non-numeric values throw.
                If m_ds(ix)(m_dataValueField) Is DBNull.Value Then
                    ValuesArray(ix) = 0
                Else
                    ValuesArray(ix) = Convert.ToInt32(m_ds(ix)(m_dataValueField))
                End If
            Next ix

            ' A fresh builder is made on every call, so no state carries over between images. Its
            ' settings must be applied after this line.
            InitializeBuilder()

            cBuilder.Thickness = mThickness
            cBuilder.AutoCalculateThickness = mAutoCalculateThickness

            cBuilder.Build(m_font, ValuesArray, NameArray, m_colorArray)

            Return cBuilder.GetChart
        End Function

        Private Sub InitializeBuilder()
            cBuilder = New PieChart3DBuilder(m_width, m_height)
        End Sub

    End Class

    ''' <summary>
    ''' Fakes depth by painting the same pie many times, each one shifted down by a pixel.
    ''' </summary>
    Public Class Pie3D


        'The default pie thickness. Can be set by the user
        Public mThickness As Integer = 20

        'store the chart width
        Protected mWidth As Integer

        'store the chart height
        Protected mHeight As Integer

        'pie values to be shown
        Protected mValueArray As Integer()

        'pie starting angle based on the value percentages
        Protected mStartAngle As Single()

        'pie sweep angle based on the value percentages
        Protected mSweepAngle As Single()

        'percentage distribution of each pie value with respect to the 
        'sum of all pie values
        Protected mPercentValue As Single()

        'pie colors 
        Protected mColors As System.Drawing.Color()

        Public Function Draw(ByVal valueArray() As Integer,
            ByVal colorArray() As Color, ByVal Width As Integer,
                ByVal Height As Integer, ByVal Thickness As Integer) As System.Drawing.Image

            'Values
            mValueArray = valueArray

            'Colors
            mColors = colorArray

            'Depth
            mThickness = Thickness

            'Width and height
            mWidth = Width
            mHeight = Height

            ' A thickness above the image height falls back to 20. For example, height 200 and
            ' thickness 20 give an ellipse 180 high, drawn at offsets 20 down to 0.
            If (mThickness > mHeight) Then
                mThickness = 20
            End If
            Dim pieHeight As Integer = mHeight - mThickness

            'Draw the 3D pie
            Dim bitMap As Bitmap = New Bitmap(mWidth, mHeight)
            Dim grp As Graphics = System.Drawing.Graphics.FromImage(bitMap)
            Dim z As Integer
            Dim i As Integer

            'Set the antialiasing to true for smoothing look
            grp.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            'Calculate the angles first
            CalculateAngles()

            'The background color for the shapes that are not painted
            Dim bgroundBrush As SolidBrush = New SolidBrush(Color.White)

            'The z-offset determines the height of the cylinder which
            'gives the 3D effect. If it is not set then we just
            'draw a two dimensional pie

            If (mThickness <> 0) Then
                'Draw the cylinder by first drawing successive pies by an offset of 1 till the 
                'given thickness. We will get the desired cylinder expect for the top and bottom 
                'pies which we will be drawing later
                For z = mThickness To 0 Step -1
                    ' The side wall is drawn darkened, bottom layer first, so each higher layer
                    ' covers the one below. Colors repeat when there are fewer colors than values.
                    For i = 0 To mValueArray.Length - 1
                        Dim sideRect As Rectangle = New Rectangle(0, z, mWidth, pieHeight)
                        bgroundBrush.Color = Utility.GetDarkColor(mColors(i Mod mColors.Length), 80)
                        grp.FillPie(bgroundBrush, sideRect, mStartAngle(i), mSweepAngle(i))
                    Next
                Next
            End If

            'Draw the top pies of the cylinder. It's the inner pies with an offset of
            'pieHeight*0.01

            For z = pieHeight * 0.01F To 0 Step -1
                ' z is an Integer, so pieHeight * 0.01 is rounded. For example, 180 gives 1.8, so
                ' top faces are drawn at offsets 2, 1 and 0, and the last face sits at offset 0.
                For i = 0 To mValueArray.Length - 1
                    Dim rect As Rectangle = New Rectangle(0, z, mWidth, pieHeight)
                    Dim br As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(rect, Utility.GetLightColor(mColors(i Mod mColors.Length), 80), Utility.GetDarkColor(mColors(i Mod mColors.Length), 80), Drawing2D.LinearGradientMode.ForwardDiagonal)
                    grp.FillPie(br, rect, mStartAngle(i), mSweepAngle(i))
                    ' A new gradient brush is made for every slice and layer, so each one is
                    ' disposed at once.
                    br.Dispose()
                Next
            Next

            'Release the resources
            bgroundBrush.Dispose()
            bgroundBrush = Nothing
            grp.Dispose()
            Return bitMap

            'Gets the starting angles and the sweep angles of the various pie
            'values based on the percentage distribution of the values with respect
            'to the sum of the values
        End Function

        ''' <summary>
        ''' All-zero values make the sum 0, so every percentage becomes NaN.
        ''' </summary>
        Private Sub CalculateAngles()
            Dim i As Integer
            Dim percentSum As Single
            Dim sumAngle As Single
            Dim sum As Single
            ' VB array bounds give Length + 1 elements; the last one is never written.
            mStartAngle = New Single(mValueArray.Length) {}
            mSweepAngle = New Single(mValueArray.Length) {}
            mPercentValue = New Single(mValueArray.Length) {}

            sumAngle = 0
            For i = 0 To mValueArray.Length - 1
                sum = sum + mValueArray(i)
            Next i

            'Store the percentage value of each value with respect to the sum of the values
            For i = 0 To mValueArray.Length - 1
                ' For example, values 1, 1 and 2 sum to 4 and give 90, 90 and 180 degrees.
                mPercentValue(i) = CType(CType(mValueArray(i), Single) / sum, Single) * 360
                If (i > 0) Then
                    percentSum += mPercentValue(i - 1)
                End If
                mStartAngle(i) = TransformAngle(percentSum)
                sumAngle = mStartAngle(i)
                Dim tempSweepAngle As Single = mPercentValue(i)
                ' Sweeps that are multiples of 180 are kept as they are. Any other sweep is
                ' recomputed as mapped end minus mapped start, so adjacent slices share an edge on
                ' the ellipse.
                If (tempSweepAngle Mod 180 <> 0) Then 'To ensure perfect filling of the ellipses
                    tempSweepAngle = TransformAngle(percentSum + tempSweepAngle) - sumAngle
                End If
                ' A mapped end that wraps past 360 gives a negative difference, so 360 is added
                ' back.
                If (tempSweepAngle < 0) Then 'Neglect the case of -0 also - it's equal to 0 though it's -
                    tempSweepAngle += 360
                End If
                mSweepAngle(i) = tempSweepAngle
            Next i
        End Sub

        'Maps the basic pie angle onto the ellipse
        Private Function TransformAngle(ByVal angle As Single) As Single
            ' Scales the circle point by width and height to find the matching angle on the
            ' ellipse. For example, width 400, height 200 and angle 45 give about 26.6. The result
            ' is always in 0 to 360.
            Dim aX As Double = mWidth * Math.Cos(angle * Math.PI / 180)
            Dim aY As Double = mHeight * Math.Sin(angle * Math.PI / 180)
            Dim ang As Double = Math.Atan2(aY, aX) * 180 / Math.PI
            If (ang < 0) Then
                Return CType((ang + 360), Single)
            Else
                Return CType(ang, Single)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Shifts each channel by d and clamps it at 0 or 255. The result is always opaque, because
    ''' FromArgb is called without an alpha value.
    ''' </summary>
    Public Class Utility
        'Darken the color
        Public Shared Function GetDarkColor(ByVal c As Color, ByVal d As Byte) As Color
            Dim r As Byte = 0
            Dim g As Byte = 0
            Dim b As Byte = 0

            ' For example, with d = 80, R 100 becomes 20 and R 50 becomes 0.
            If c.R > d Then
                r = c.R - d
            End If

            If c.G > d Then
                g = c.G - d
            End If

            If c.B > d Then
                b = c.B - d
            End If

            Return System.Drawing.Color.FromArgb(r, g, b)
        End Function

        'Lighten the color
        Public Shared Function GetLightColor(ByVal c As Color, ByVal d As Byte) As Color
            Dim r As Byte = 255
            Dim g As Byte = 255
            Dim b As Byte = 255

            ' The sum is widened to Integer so Byte arithmetic cannot overflow. For example, R 200
            ' with d = 80 gives 280, so R stays 255.
            If (CInt(c.R) + d <= 255) Then
                r = CType(CInt(c.R) + d, Byte)
            End If

            If (CInt(c.G) + d <= 255) Then
                g = CType(CInt(c.G) + d, Byte)
            End If

            If (CInt(c.B) + d <= 255) Then
                b = CType(CInt(c.B) + d, Byte)
            End If

            Return System.Drawing.Color.FromArgb(r, g, b)
        End Function
    End Class
End Namespace
