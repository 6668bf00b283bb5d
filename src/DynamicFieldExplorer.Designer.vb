Option Strict On
Option Explicit On

Partial Class DynamicFieldExplorer

    Protected WithEvents View As ListView
    Protected WithEvents PageColumn As ColumnHeader
    Protected WithEvents CaptionColumn As ColumnHeader
    Protected WithEvents TypeColumn As ColumnHeader
    Protected WithEvents MainMenu As MainMenu

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(ViewContextMenu)
            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainMenu = New MainMenu
        Me.View = New ListView
        Me.PageColumn = New ColumnHeader
        Me.CaptionColumn = New ColumnHeader
        Me.TypeColumn = New ColumnHeader
        Me.View.Columns.Add(Me.PageColumn)
        Me.View.Columns.Add(Me.CaptionColumn)
        Me.View.Columns.Add(Me.TypeColumn)
        Me.View.FullRowSelect = True
        Me.View.Location = New System.Drawing.Point(8, 32)
        Me.View.Size = New System.Drawing.Size(224, 228)
        Me.View.View = System.Windows.Forms.View.Details
        Me.PageColumn.Text = ""
        Me.PageColumn.Width = 70
        Me.CaptionColumn.Text = ""
        Me.CaptionColumn.Width = 70
        Me.TypeColumn.Text = ""
        Me.TypeColumn.Width = 50
        Me.Controls.Add(View)
        Me.Menu = Me.MainMenu
    End Sub

End Class
