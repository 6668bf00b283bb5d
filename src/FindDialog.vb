''' <summary>
''' Collects search criteria: a file name, text to look for in content, and whether to include
''' subfolders. A CommonDialog built on this form shows it, and its events drive the flow. On
''' InitializeDialog the input panel opens and the name box gets focus. AcceptingDialog refuses the
''' search when both boxes are empty, and DialogAccepted copies the inputs into the read-only
''' properties.
''' </summary>
Public Class FindDialog

    Public Sub New()
        MyBase.New()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        FormTracker.Track(Me)

        LocalizeForm()

    End Sub

    ' Localize the form based on application's current language.
    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("FindDialog.HeaderText")
        TitleLabel.Text = ResourceManager.GetString("FindDialog.TitleLabel.Text")
        FileNameLabel.Text = ResourceManager.GetString("FindDialog.FileNameLabel.Text")
        ContentLabel.Text = ResourceManager.GetString("FindDialog.ContentLabel.Text")
        IncludeSubfoldersCheck.Text = ResourceManager.GetString("FindDialog.IncludeSubfoldersCheck.Text")
    End Sub


    ''' <summary>
    ''' This field initializer runs straight after MyBase.New, so the dialog already exists when
    ''' LocalizeForm sets its header. WithEvents lets the Handles clauses below bind to it.
    ''' </summary>
    Protected WithEvents _CommonDialog As New CommonDialog(Me)

    Protected _FileName As String
    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property

    Protected _Content As String
    Public ReadOnly Property Content() As String
        Get
            Return _Content
        End Get
    End Property

    Protected _IncludeSubfolders As Boolean
    Public ReadOnly Property IncludeSubfolders() As Boolean
        Get
            Return _IncludeSubfolders
        End Get
    End Property

    Public Overloads Function ExecuteDialog(ByVal owner As System.Windows.Forms.Form) As Boolean
        Return _CommonDialog.ExecuteDialog(owner)
    End Function


    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Show()
        FileNameText.Focus()
    End Sub
    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog
        ' Either box alone is enough to accept, so only a search with both boxes empty is refused
        ' and the dialog stays open.
        If FileNameText.Text = "" And ContentText.Text = "" Then
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0038"))
            e.Accept = False
        End If
    End Sub
    Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
        ' The values are copied only on acceptance, so a cancelled dialog leaves the properties as
        ' they were.
        _FileName = FileNameText.Text
        _Content = ContentText.Text
        _IncludeSubfolders = IncludeSubfoldersCheck.Checked
    End Sub

End Class
