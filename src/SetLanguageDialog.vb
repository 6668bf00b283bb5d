''' <summary>
''' Tools ▸ Set language: the system language or one of the languages whose strings ship. The
''' choice is kept in the settings and used from the next start, which the dialog offers.
''' </summary>
Public Class SetLanguageDialog

    ''' <summary>
    ''' Raised after the dialog closed with a new language and the user agreed to restart.
    ''' </summary>
    Public Event RequestShutdown()

    Protected _LanguageChanged As Boolean = False

    Public Sub New()
        MyBase.New()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        FormTracker.Track(Me)

        LocalizeForm()

    End Sub

#Region " Localization Methods "

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("SetLanguageDialog.HeaderText")
        Me.LanguageLabel.Text = ResourceManager.GetString("SetLanguageDialog.LanguageLabel.Text")
    End Sub

#End Region

#Region " CommonDialog-Implementation "

    Protected WithEvents _CommonDialog As New CommonDialog(Me)

    ''' <summary>
    ''' The restart is offered once the dialog is closed, so the explorer may shut down.
    ''' </summary>
    Public Function ExecuteDialog(ByVal owner As System.Windows.Forms.Form) As Boolean

        If Not _CommonDialog.ExecuteDialog(owner) Then Return False

        If _LanguageChanged AndAlso _
           Application.ShowDialog(ResourceManager.GetString("SetLanguageDialog.RestartMessage"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            RaiseEvent RequestShutdown()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Item 0 is the system language; item n + 1 is ApplicationLanguage n.
    ''' </summary>
    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog

        SIP.Hide()
        Me.LanguageCombo.Items.Add(ResourceManager.GetString("SetLanguageDialog.SystemLanguage"))
        For Each language As Globalization.ApplicationLanguage In [Enum].GetValues(GetType(Globalization.ApplicationLanguage))
            Me.LanguageCombo.Items.Add(ResourceManager.GetString("Language." & language.ToString()))
        Next

        If Settings.CurrentSettings.UseSystemLanguage Then
            Me.LanguageCombo.SelectedIndex = 0
        Else
            Me.LanguageCombo.SelectedIndex = CInt(Settings.CurrentSettings.Language) + 1
        End If

    End Sub

    Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted

        Dim useSystemLanguage As Boolean = Me.LanguageCombo.SelectedIndex = 0
        Dim language As Globalization.ApplicationLanguage = Settings.CurrentSettings.Language
        If Not useSystemLanguage Then
            language = CType(Me.LanguageCombo.SelectedIndex - 1, Globalization.ApplicationLanguage)
        End If

        _LanguageChanged = useSystemLanguage <> Settings.CurrentSettings.UseSystemLanguage OrElse _
                           language <> Settings.CurrentSettings.Language

        Settings.CurrentSettings.UseSystemLanguage = useSystemLanguage
        Settings.CurrentSettings.Language = language

    End Sub

#End Region

End Class
