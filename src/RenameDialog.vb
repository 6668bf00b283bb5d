''' <summary>
''' Edits a single name through a CommonDialog. The caller sets Title and Name, calls ExecuteDialog,
''' and reads Name back afterwards. The name is loaded into the box when the dialog opens and
''' written back only when it is accepted, so cancelling leaves Name unchanged.
''' </summary>
Public Class RenameDialog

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
        NameLabel.Text = ResourceManager.GetString("RenameDialog.NameLabel.Text")
    End Sub


    Protected WithEvents _CommonDialog As New CommonDialog(Me)

    ''' <summary>
    ''' This hides the form's own Title, so the text shows as the common dialog's header instead.
    ''' </summary>
    Public Shadows Property Title() As String
        Get
            Return _CommonDialog.HeaderText
        End Get
        Set(ByVal Value As String)
            _CommonDialog.HeaderText = Value
        End Set
    End Property

    Protected _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Overloads Function ExecuteDialog(ByVal owner As System.Windows.Forms.Form) As Boolean
        Return _CommonDialog.ExecuteDialog(owner)
    End Function


    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Show()
        NameText.Text = _Name
        NameText.Focus()
        ' With the whole name selected, typing replaces the old name instead of adding to it.
        NameText.SelectAll()
    End Sub
    Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
        _Name = NameText.Text
    End Sub

End Class
