' Draws a chart background with labelled horizontal value lines and builds bar-style chart images
' from bound data. BackGroundBase.Draw stores the size, font and values and then calls the
' overridable DrawBackGround, which leaves its image in mBG. SimpleBackGround derives the line
' count, maximum, value step, pixel step and left margin, then draws a frame, the lines and their
' labels. BarChart turns its bound rows into label and integer arrays, chooses a builder by
' ChartType and returns the builder's image.
Imports System
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Diagnostics

Namespace Controls


	''' <summary>
	''' The base DrawBackGround does nothing, so Draw on this class returns mBG unchanged, which is
	''' Nothing unless a subclass set it.
	''' </summary>
	Public Class BackGroundBase

		Protected mWidth As Integer
		Protected mHeight As Integer
		Protected mFont As Font
		Protected mValues() As Integer

		Protected mBG As Image
		Protected g As Graphics

		Public Property Height() As Integer
			Get
				Return mHeight
			End Get
			Set(ByVal Value As Integer)
				Trace.Write(Value)
				If Value < 0 Then Throw (New ArgumentException("Height can not be less then zero"))
				mHeight = Value
			End Set
		End Property
		Public Property Width() As Integer
			Get
				Return mWidth
			End Get
			Set(ByVal Value As Integer)
				If Value < 0 Then Throw (New ArgumentException("Width can not be less then zero"))
				mWidth = Value
			End Set
		End Property
		Public Property Font() As Font
			Get
				Return mFont
			End Get
			Set(ByVal Value As Font)
				mFont = Value
			End Set
		End Property

		''' <summary>
		''' Width and Height go through the properties, so negative sizes throw before any drawing.
		''' The returned image is not disposed here.
		''' </summary>
		Public Function Draw(ByVal Width As Integer, ByVal Height As Integer, ByVal Font As Font, ByVal Values() As Integer) As Drawing.Image
			Me.Font = Font
			Me.Width = Width

			Me.Height = Height
			mValues = Values
			DrawBackGround()
			Return mBG
		End Function

		Protected Overridable Sub DrawBackGround()

		End Sub

	End Class


	Public Class SimpleBackGround
		Inherits BackGroundBase

		Private MinValue As Integer
		Private MaxValue As Integer
		Private mLineCount As Integer = 5
		Private valueInterval As Integer
		Private drawInterval As Integer
		Private mLeftMargin As Integer = 0
		Private topMargin As Integer = 5
		Private bottomMargin As Integer = 5
		Private zeroValue As Integer = 0

		''' <summary>
		''' Highest labelled value, the value step times the line count; it reflects the last
		''' DrawBackGround run.
		''' </summary>
		Public Property TopValue() As Integer
			Get
				Return Me.valueInterval * mLineCount
			End Get
			Set(ByVal Value As Integer)

			End Set
		End Property
		Public Property LineCount() As Integer
			Get
				Return mLineCount
			End Get
			Set(ByVal Value As Integer)
				If Value < 0 Then Throw (New ArgumentException("Width can not be less then zero"))
				mLineCount = Value
			End Set
		End Property
		Public ReadOnly Property LeftMargin() As Integer
			Get
				Return mLeftMargin
			End Get
		End Property

		Protected Overrides Sub DrawBackGround()

			' Overrides any LineCount that was set. CType rounds half to even, so a height of 300
			' gives 6 lines and a height of 125 gives 2; below 75 there is one line.
			mLineCount = Math.Max(1, CType(mHeight / 50, Integer))

			Dim myPen As New Pen(Color.Black)
			mBG = New Bitmap(mWidth, mHeight)
			g = Graphics.FromImage(mBG)

			' The order matters: the value step needs MaxValue and the line count, the pixel step
			' needs the line count, and the left margin needs g and MaxValue.
			Me.SetMaxMin()
			Me.CalculateZeroValue()
			Me.CaclulateValueInterval()
			Me.CalculateDrawInterval()
			Me.CalculateLeftMargin()

			' The frame starts right of the label column and spans the height between the top and
			' bottom margins; the -1 keeps the right and bottom edges inside the bitmap.
			g.DrawRectangle(myPen, mLeftMargin, topMargin, mWidth - mLeftMargin - 1, mHeight - topMargin - bottomMargin - 1)

			Dim myBrush As SolidBrush = New SolidBrush(Color.Black)


			' Labels count down from the top value by one step per line. Example: height 300 and
			' maximum 47 give 6 lines, a step of 8 and a pixel gap of 48, labelled 48, 40, 32, 24,
			' 16, 8.
			Dim ValueLine As Integer = valueInterval * mLineCount

			Dim i As Integer
			Dim posY As Integer = 0
			For i = 0 To mLineCount - 1
				g.DrawString(ValueLine.ToString, mFont, myBrush, 0, posY)
				g.DrawLine(myPen, mLeftMargin, posY + topMargin, mWidth, posY + topMargin)
				posY += drawInterval
				ValueLine -= valueInterval
			Next

			' After the loop posY equals lines times gap, for example 6 × 48 = 288, and the zero
			' label is drawn at 288 − 10 = 278.
			g.DrawString(Me.zeroValue.ToString, mFont, myBrush, 0, posY - Me.topMargin - Me.bottomMargin)


			myPen.Dispose()
			myBrush.Dispose()
			g.Dispose()
			myPen = Nothing
			myBrush = Nothing
			g = Nothing

		End Sub

		''' <summary>
		''' Needs a non-empty mValues, because it reads mValues(0) before scanning the rest.
		''' </summary>
		Protected Sub SetMaxMin()

			MinValue = mValues(0)
			MaxValue = mValues(0)

			Dim i As Integer

			For i = 1 To mValues.Length - 1

				If mValues(i) < MinValue Then
					MinValue = mValues(i)
				End If
				If mValues(i) > MaxValue Then
					MaxValue = mValues(i)
				End If
			Next

		End Sub

		''' <summary>
		''' Rounds MaxValue divided by the line count up to one significant digit. Example: 470 over
		''' 5 lines is 94, shifted once to 9.4, ceiling 10, scaled back to 100.
		''' </summary>
		Protected Sub CaclulateValueInterval()

			Dim maxValueTemp As Double = MaxValue / mLineCount
			Dim i As Integer = 0

			While maxValueTemp >= 10
				maxValueTemp /= 10
				i += 1
			End While

			maxValueTemp = Math.Ceiling(maxValueTemp)

			For a As Integer = 0 To i - 1
				maxValueTemp *= 10
			Next

			Me.valueInterval = Convert.ToInt32(maxValueTemp)

		End Sub
		Protected Sub CalculateDrawInterval()

			' Pixel gap between lines is the plot height after both margins divided by the line
			' count; Convert.ToInt32 rounds halves to even.
			Me.drawInterval = Convert.ToInt32((mHeight - topMargin - bottomMargin) / mLineCount)

		End Sub
		Protected Sub CalculateZeroValue()
			Me.zeroValue = 0
		End Sub
		Protected Sub CalculateLeftMargin()

			' Label column width is the measured width of MaxValue's text plus 10 pixels of
			' padding.
			Dim stringSize As SizeF = g.MeasureString(MaxValue.ToString, mFont)
			mLeftMargin = Convert.ToInt32(stringSize.Width) + 10

		End Sub


	End Class

	<ToolboxData("<{0}:BarChart runat=server></{0}:BarChart>")> _
	Partial Public Class BarChart
		Inherits ControlBase

#Region " Member Variables "

		Protected m_ChartType As ChartType = ChartType.BarChartGradient

#End Region

#Region " Properties "

		<Description("The type of chart"), DefaultValue(GetType(ChartType), "BarChartGradient"), Category("Appearance")> _
		Public Property ChartType() As ChartType
			Get
				Return m_ChartType
			End Get
			Set(ByVal Value As ChartType)
				m_ChartType = Value
			End Set
		End Property

#End Region

#Region " Methods "

		''' <summary>
		''' Each row of m_ds gives one label and one value, in the same order. DBNull values count
		''' as 0, and others go through Convert.ToInt32, which rounds fractions to even. The builder
		''' is disposed once its image has been taken.
		''' </summary>
		Protected Overrides Function GetChartImage() As System.Drawing.Image
			Dim i As Integer

			' With zero rows both arrays get upper bound −1, meaning length 0.
			Dim labels(m_ds.Count - 1) As String
			For i = 0 To labels.Length - 1
				labels(i) = m_ds(i)(m_dataTextField).ToString
			Next

			Dim values(m_ds.Count - 1) As Integer
			For i = 0 To values.Length - 1
				If m_ds(i)(m_dataValueField) Is System.DBNull.Value Then
					values(i) = 0
				Else
					values(i) = Convert.ToInt32(m_ds(i)(m_dataValueField))
				End If
			Next

			InitializeBuilder()
			m_builder.Build(m_font, values, labels, m_colorArray)
			Dim result As Image = m_builder.GetChart()
			m_builder.Dispose()
			Return result

		End Function

		''' <summary>
		''' Any ChartType other than the four tested falls back to BarChart3DBuilder, the same
		''' builder as ChartType.BarChart.
		''' </summary>
		Private Sub InitializeBuilder()

			If m_ChartType = ChartType.BarChart Then
				m_builder = New BarChart3DBuilder(m_width, m_height)
			ElseIf m_ChartType = ChartType.BarChartGradient Then
				m_builder = New BarChart3DGradientBuilder(m_width, m_height)
			ElseIf m_ChartType = ChartType.CylinderChart Then
				m_builder = New CylinderChartBuilder(m_width, m_height)
			ElseIf m_ChartType = ChartType.CylinderChartGradient Then
				m_builder = New CylinderChartGradientBuilder(m_width, m_height)
			Else
				m_builder = New BarChart3DBuilder(m_width, m_height)
			End If

		End Sub

#End Region

	End Class

End Namespace
