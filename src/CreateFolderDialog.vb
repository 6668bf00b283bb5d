''' <summary>
''' Asks the user for a folder name and creates that folder beneath ParentFolder. ParentFolder must
''' be set before ExecuteDialog, because both the suggested name and the acceptance check combine
''' the typed name with its full path. Showing and accepting are handed to an owned CommonDialog,
''' and this form handles that helper's InitializeDialog and AcceptingDialog events. On initialize
''' it calls SIP.Show and fills the name box with the first free name: the resource Constant.0006,
''' then Constant.0007 formatted with 1, 2, 3 and so on while a folder of that name exists. On
''' accept it refuses, with an error message, when the folder already exists or CreateSubdirectory
''' throws; otherwise NewFolder holds the created directory, and it stays Nothing until then.
''' </summary>
Public Class CreateFolderDialog

    Protected WithEvents _CommonDialog As CommonDialog

    Protected _ParentFolder As System.IO.DirectoryInfo = Nothing
    Protected _NewFolder As System.IO.DirectoryInfo = Nothing

    Public Sub New()
        MyBase.New()

        _CommonDialog = New CommonDialog(Me)
        Me.DialogResult = DialogResult.OK

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        FormTracker.Track(Me)

        LocalizeForm()
    End Sub

    Protected Sub LocalizeForm()
        _CommonDialog.HeaderText = ResourceManager.GetString("CreateFolderDialog.HeaderText")
        NameLabel.Text = ResourceManager.GetString("CreateFolderDialog.NameLabel.Text")
    End Sub

    Public Property ParentFolder() As System.IO.DirectoryInfo
        Get
            Return _ParentFolder
        End Get
        Set(ByVal Value As System.IO.DirectoryInfo)
            _ParentFolder = Value
        End Set
    End Property

    Public ReadOnly Property NewFolder() As System.IO.DirectoryInfo
        Get
            Return _NewFolder
        End Get
    End Property

    Public Function ExecuteDialog(ByVal owner As System.Windows.Forms.Form) As Boolean
        Return _CommonDialog.ExecuteDialog(owner)
    End Function

    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Show()

        NameText.Text = GetDefaultName()
        NameText.Focus()
        NameText.SelectAll()
    End Sub

    Protected Function GetDefaultName() As String
        Dim name As String = ResourceManager.GetString("Constant.0006")
        Dim i As Integer = 1

        Do While System.IO.Directory.Exists(System.IO.Path.Combine(_ParentFolder.FullName, name))
            name = ResourceManager.GetString("Constant.0007", i.ToString(System.Globalization.CultureInfo.InvariantCulture))
            i = i + 1
        Loop

        Return name
    End Function

    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog
        If System.IO.Directory.Exists(System.IO.Path.Combine(_ParentFolder.FullName, NameText.Text)) Then
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0043"))
            e.Accept = False
            Exit Sub
        End If

        Try
            _NewFolder = _ParentFolder.CreateSubdirectory(NameText.Text)
        Catch
            Application.ShowErrorMessage(ResourceManager.GetString("Message.0033"))
            e.Accept = False
        End Try
    End Sub
End Class
