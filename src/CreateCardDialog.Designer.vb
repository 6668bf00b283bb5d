Partial Class CreateCardDialog
	Inherits System.Windows.Forms.Form

	Protected WithEvents MainMenu As System.Windows.Forms.MainMenu
	Protected WithEvents ListView As System.Windows.Forms.ListView

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If (disposing) Then
			FormTracker.Release(Me)
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		MainMenu = New System.Windows.Forms.MainMenu
		Me.ListView = New System.Windows.Forms.ListView
		'
		'ListView
		'
		ListView.Location = New System.Drawing.Point(8, 32)
		ListView.Size = New System.Drawing.Size(224, 228)
		ListView.View = System.Windows.Forms.View.SmallIcon
		Me.Controls.Add(ListView)
		'
		'CreateCardDialog
		'
		Menu = MainMenu
	End Sub
End Class
