' Asks whether to create a new key card or upgrade an existing one, using two radio buttons inside
' a CommonDialog frame. ExecuteDialog shows the dialog, and the DialogAccepted handler copies the
' checked radio button into UserChoice, so callers read UserChoice after ExecuteDialog returns.
Option Explicit On 
Option Strict On

Imports System.ComponentModel

Public Class WelcomeKeyCardDialog
    Inherits Form

#Region "Form & Control Definitions"

    Protected WithEvents _CommonDialog As CommonDialog

#End Region

#Region "Form Localization"

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("WelcomeKeyCardDialog.HeaderText")
        Me.DescriptionText.Text = ResourceManager.GetString("WelcomeKeyCardDialog.DescriptionText.Text")
        Me.NewKeyCardRadioButton.Text = ResourceManager.GetString("WelcomeKeyCardDialog.NewKeyCardRadioButton.Text")
        Me.UpgradeKeyCardRadioButton.Text = ResourceManager.GetString("WelcomeKeyCardDialog.UpgradeKeyCardRadioButton.Text")
    End Sub

#End Region

#Region "Form Parameters"

    Public Enum WelcomeKeyCardDialogEnum
        NewKeyCard
        UpgradeKeyCard
    End Enum

    ''' <summary>
    ''' Starts at NewKeyCard, so UserChoice reports NewKeyCard if the dialog is never accepted or if
    ''' neither button is checked on acceptance.
    ''' </summary>
    Protected _UserChoice As WelcomeKeyCardDialogEnum = WelcomeKeyCardDialogEnum.NewKeyCard

    Public ReadOnly Property UserChoice() As WelcomeKeyCardDialogEnum
        Get
            Return _UserChoice
        End Get
    End Property

#End Region

#Region "Form Lifetime"

    Public Sub New()
        MyBase.New()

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

    ''' <summary>
    ''' The choice is captured only on acceptance; if both buttons were checked, the later
    ''' NewKeyCard test would win.
    ''' </summary>
    Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
        If Me.UpgradeKeyCardRadioButton.Checked Then
            _UserChoice = WelcomeKeyCardDialogEnum.UpgradeKeyCard
        End If
        If Me.NewKeyCardRadioButton.Checked Then
            _UserChoice = WelcomeKeyCardDialogEnum.NewKeyCard
        End If
    End Sub

#End Region

End Class
