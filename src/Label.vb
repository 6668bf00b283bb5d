Option Strict On
Option Explicit On

''' <summary>
''' Label control.
''' </summary>
''' <remarks>
''' * Property ForeColor implemented.
''' </remarks>
Public Class Label
    Inherits Control

    ' Protected instance variables
    Protected _ForeBrush As SolidBrush

    ' True if Dispose has been called
    Private _Disposed As Boolean = False

    ''' <summary>
    ''' Default constructor. Initializes the label.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The brush follows the inherited colour until ForeColor is set.
        _ForeBrush = New SolidBrush(MyBase.ForeColor)
    End Sub

    ''' <summary>
    ''' The text associated with this label.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
            ' OnPaint draws the text itself, so a repaint is needed for changes to show.
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The foreground color of the label.
    ''' </summary>
    Public Overrides Property ForeColor() As Drawing.Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
            ' The old brush is disposed before it is replaced, so it is not left undisposed.
            _ForeBrush.Dispose()
            _ForeBrush = New SolidBrush(MyBase.ForeColor)
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal E As PaintEventArgs)
        Dim stringSize As SizeF = E.Graphics.MeasureString(MyBase.Text, Font)
        ' Centres the text vertically. For example, a height of 21 and a text height of 14.4
        ' give 6.6, which rounds to 7 and halves to a top of 3. Text taller than the control
        ' gets a negative top.
        Dim rectangle As New RectangleF(0, CLng(ClientSize.Height - stringSize.Height) \ 2, ClientSize.Width, stringSize.Height)
        E.Graphics.DrawString(MyBase.Text, Font, _ForeBrush, rectangle)
    End Sub

End Class
