''' <summary>
''' Starts the application: checks the runtime, loads settings, language and templates, turns on
''' optional log-off trackers, shows the explorer with an optional sign-in, and opens a card file
''' given on the command line before the message loop begins.
''' </summary>
Public Class Main

	Public Shared Sub Main(ByVal args() As String)
		If Not CheckCLRVersion() Then
			Application.ShowErrorMessage("CryptoCard requires .Net Compact Framework 1.0 Service Pack 2.")
			Return
		End If

		Settings.Load()

		If Not Settings.CurrentSettings.UseSystemLanguage Then
			Globalization.SetCurrentLanguage(Settings.CurrentSettings.Language)
		End If

		Application.TemplateBuffer.Load()

		If Settings.CurrentSettings.ExecuteSetup Then
			Welcome.Show()
			Settings.CurrentSettings.ExecuteSetup = False
		End If

		If Settings.CurrentSettings.LogOffOnPower Then
			PowerTracker.StartTracking()
		End If

		' A time-out of zero switches off idle tracking; FormTracker.Start runs here, before the
		' explorer is built, because Track does nothing until Start has been called.
		If Not Settings.CurrentSettings.LogOffTimeOut = 0 Then
			FormTracker.Start()
			TimeOutTracker.Start()
		End If

		Dim CardExplorer As New Explorer()
		CardExplorer.Show()

		If Settings.CurrentSettings.ShowAuthentication Then
			Dim Dialog As New AuthenticationDialog
			Dialog.ExecuteDialog(CardExplorer)
			Dialog.Dispose()
		End If

		WinAPI.SetForegroundForm(CardExplorer)

		' Only exactly one argument is read as a card path; none or several are ignored.
		If args.Length = 1 Then
			ReadCard(CardExplorer, args(0))
		End If

		System.Windows.Forms.Application.Run(CardExplorer)

	End Sub

	''' <summary>
	''' Each of the four version parts is checked against its own minimum; the runtime 1.0.3316.0
	''' itself passes.
	''' </summary>
	Protected Shared Function CheckCLRVersion() As Boolean
		'Required runtime version: 1.0.3316.0
		Return Environment.Version.Major >= 1 AndAlso _
			Environment.Version.Minor >= 0 AndAlso _
			Environment.Version.Build >= 3316 AndAlso _
			Environment.Version.Revision >= 0
	End Function

	Protected Shared Sub ReadCard(ByVal owner As System.Windows.Forms.Form, ByVal path As String)
		Dim Card As Card

		Dim Editor As CardEditor

		Try
			' Only the header is read first, to learn whether the card is encrypted and a sign-in
			' is needed before the full open; cancelling the dialog ends without a message.
			Dim Header As CardHeader = CardHeader.OpenHeader(path)

			If Header.Encrypted AndAlso _
			   Not Authentication.Authenticated Then
				Dim Dialog As New AuthenticationDialog
				If Not Dialog.ExecuteDialog(owner) Then
					Dialog.Dispose()
					Return
				End If
				Dialog.Dispose()
			End If

			Card = Card.Open(path, Authentication.CurrentKeyCard)
		Catch ex As InvalidKeyCardException
			Application.ShowErrorMessage(ResourceManager.GetString("Message.0022", New String() {System.IO.Path.GetFileNameWithoutExtension(path)}))
			Return
		Catch ex As TemplateNotAvailableException
			Application.ShowErrorMessage(ResourceManager.GetString("Message.0019", New String() {ex.TemplateName, System.IO.Path.GetFileNameWithoutExtension(path)}))
			Return
		Catch ex As Exception
			Application.ShowErrorMessage(ResourceManager.GetString("Message.0020", New String() {System.IO.Path.GetFileNameWithoutExtension(path)}))
			Return
		End Try

		Editor = New CardEditor()
		Editor.ExecuteDialog(owner, CardEditor.CardEditorMode.Reading, Card, path)
	End Sub

End Class
