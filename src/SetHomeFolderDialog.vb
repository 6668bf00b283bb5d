''' <summary>
''' Tools ▸ Set home folder, and the explorer's start when the stored home folder is gone: the
''' first-run folder step, starting from the folder in use.
''' </summary>
Public Class SetHomeFolderDialog
    Inherits WelcomeChooseFolder

    Public Sub New()
        MyBase.New()

        FormTracker.Track(Me)

        _CommonDialog.HeaderText = ResourceManager.GetString("SetHomeFolderDialog.HeaderText")
        ' Added after the base class's handler, so it runs after it.
        AddHandler _CommonDialog.InitializeDialog, AddressOf InitializeDialogHandler
    End Sub

    Public Overloads Function ExecuteDialog(ByVal owner As System.Windows.Forms.Form) As Boolean
        Return _CommonDialog.ExecuteDialog(owner)
    End Function

    ''' <summary>
    ''' A stored folder that is gone still shows, so the user sees which one was lost.
    ''' </summary>
    Protected Sub InitializeDialogHandler()
        If Settings.CurrentSettings.HomeFolder <> "" Then
            HomeFolderText.Text = Settings.CurrentSettings.HomeFolder
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            FormTracker.Release(Me)
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
