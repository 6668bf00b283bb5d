''' <summary>
''' Container control that marks itself for repainting whenever it is resized and paints its
''' background by clearing it to its own BackColor.
''' </summary>
Public Class ContainerControl
    Inherits System.Windows.Forms.ContainerControl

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
