' Shows a fixed welcome message inside a CommonDialog frame and reports the outcome through
' ExecuteDialog.
Option Explicit On
Option Strict Off 


Public Class WelcomeDialog
    Inherits Form

#Region "Form & Control Definitions"

    Protected WithEvents _CommonDialog As CommonDialog

#End Region

#Region "Form Localization"

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("WelcomeDialog.HeaderText")
        Me.Description1Label.Text = ResourceManager.GetString("WelcomeDialog.Description1Label.Text")
        Me.Description2Label.Text = ResourceManager.GetString("WelcomeDialog.Description2Label.Text")
    End Sub

#End Region

#Region "Form Lifetime"

    Public Sub New()
        MyBase.New()

        ' The CommonDialog exists before LocalizeForm sets its header, and the result is preset to
        ' OK, so the form reports OK unless something later changes it.
        _CommonDialog = New CommonDialog(Me)
        Me.DialogResult = DialogResult.OK

        InitializeComponent()
        LocalizeForm()
    End Sub

    Public Function ExecuteDialog() As Boolean
        Return _CommonDialog.ExecuteDialog
    End Function

    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Hide()
    End Sub

#End Region

End Class
