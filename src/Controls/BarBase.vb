' Defines the contract for single-bar renderers. Callers pass a size to Draw, which checks it
' through the Width and Height setters, has the subclass's DrawBar paint a fresh bitmap into mBar,
' and returns that bitmap.
Option Strict On
Imports System.Drawing
Namespace Controls
    Public MustInherit Class BarBase

        Protected mHeight As Integer = 0
        Protected mWidth As Integer = 0
        Protected mBarColor As Color = color.lightblue
        Protected mBgColor As Color = color.white
        ''' <summary>
        ''' Set only by DrawBar; Draw returns this same object, so the caller gets the bitmap the
        ''' renderer made.
        ''' </summary>
        Protected mBar As Image = Nothing

        Sub New()

        End Sub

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

        Public Property BarColor() As Color
            Get
                Return mBarColor
            End Get
            Set(ByVal Value As Color)
                mBarColor = Value
            End Set
        End Property

        Public Property BackGroundColor() As Color
            Get
                Return mBgColor
            End Get
            Set(ByVal Value As Color)
                mBgColor = Value
            End Set
        End Property

        ''' <summary>
        ''' Height is set before Width, so with two negative arguments the height error is raised. A
        ''' zero size passes these checks and fails later, when DrawBar's new Bitmap rejects it.
        ''' </summary>
        Public Function Draw(ByVal Width As Integer, ByVal Height As Integer) As Image
            Me.Height = Height
            Me.Width = Width
            Me.DrawBar()
            Return mBar
        End Function

        ''' <summary>
        ''' Each override must create a bitmap of mWidth by mHeight and assign it to mBar before
        ''' returning.
        ''' </summary>
        Protected MustOverride Sub DrawBar()

    End Class
End Namespace
