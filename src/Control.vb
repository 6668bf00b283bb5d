''' <summary>
''' Base control that invalidates itself on every resize and paints its background by clearing it
''' with its BackColor.
''' </summary>
Public Class Control
    Inherits System.Windows.Forms.Control

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        e.Graphics.Clear(Me.BackColor)
    End Sub


End Class
