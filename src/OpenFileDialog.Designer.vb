Partial Public Class OpenFileDialog
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(Me)
        End If

        MyBase.Dispose(disposing)
    End Sub

    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu
    Protected WithEvents Tree As System.Windows.Forms.TreeView
    Protected WithEvents View As System.Windows.Forms.ListView

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.Tree = New System.Windows.Forms.TreeView
        Me.View = New System.Windows.Forms.ListView
        '
        'Tree
        '
        Me.Tree.ImageIndex = -1
        Me.Tree.Location = New System.Drawing.Point(8, 32)
        Me.Tree.SelectedImageIndex = -1
        Me.Tree.Size = New System.Drawing.Size(224, 92)
        '
        'View
        '
        Me.View.Location = New System.Drawing.Point(8, 128)
        Me.View.Size = New System.Drawing.Size(224, 132)
        Me.View.View = System.Windows.Forms.View.List
        '
        'OpenFileDialog
        '
        Me.Controls.Add(Me.View)
        Me.Controls.Add(Me.Tree)
        Me.Menu = Me.MainMenu
    End Sub

End Class
