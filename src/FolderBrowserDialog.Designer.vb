Partial Public Class FolderBrowserDialog
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(Me)
        End If

        MyBase.Dispose(disposing)
    End Sub

    Protected WithEvents Tree As System.Windows.Forms.TreeView
    Protected WithEvents MainMenu As System.Windows.Forms.MainMenu

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Tree = New System.Windows.Forms.TreeView
        Me.MainMenu = New System.Windows.Forms.MainMenu
        '
        'Tree
        '
        Me.Tree.ImageIndex = -1
        Me.Tree.Location = New System.Drawing.Point(8, 32)
        Me.Tree.SelectedImageIndex = -1
        Me.Tree.Size = New System.Drawing.Size(224, 228)
        '
        'FolderBrowserDialog
        '
        Me.Controls.Add(Me.Tree)
        Me.Menu = Me.MainMenu
    End Sub

End Class
