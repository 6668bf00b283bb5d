' Shows a file picker with a lazily filled folder tree and a list of the selected folder's files,
' and reports the chosen file's full path. Each folder node starts with a placeholder child, and
' its first expansion replaces that child with the folder's sorted subfolders. Selecting a folder
' refills the list with that folder's files that match Filter, sorted with FileComparer. The owned
' CommonDialog drives the lifecycle. InitializeDialog builds the file icon list and the root node,
' AcceptingDialog refuses acceptance while no file is selected, and DialogAccepted stores the
' file's path in FileName.
Imports System.IO

Public Class OpenFileDialog

    Protected WithEvents _CommonDialog As CommonDialog = New CommonDialog(Me)

    Public Sub New()
        MyBase.New()

        MyBase.DialogResult = System.Windows.Forms.DialogResult.OK

        InitializeComponent()

        FormTracker.Track(Me)

        CreateTreeImageList()
    End Sub

#Region " Tree Handlers "

    ''' <summary>
    ''' Subdirectories are read only on a node's first expansion, which Populated tracks, and
    ''' clearing Nodes drops the placeholder child. An exception from GetDirectories leaves
    ''' Populated False, so the next expansion retries.
    ''' </summary>
    Protected Sub Tree_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Tree.BeforeExpand
        Dim folder As FolderNode = e.Node

        If folder.Populated Then
            Return
        End If

        Dim subFolders() As System.IO.DirectoryInfo = folder.InnerFolder.GetDirectories()
        Array.Sort(subFolders, 0, subFolders.Length, New FolderComparer())

        folder.Nodes.Clear()
        For Each subFolder As System.IO.DirectoryInfo In subFolders
            folder.Nodes.Add(New FolderNode(subFolder))
        Next

        folder.Populated = True
    End Sub

    ''' <summary>
    ''' The list is rebuilt on every selection, using Filter's current value as the GetFiles search
    ''' pattern. For example, Filter "*.txt" lists only the .txt files directly in the selected
    ''' folder.
    ''' </summary>
    Protected Sub Tree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles Tree.AfterSelect
        Dim selectedFolder As FolderNode = e.Node

        Dim files() As System.IO.FileInfo = selectedFolder.InnerFolder.GetFiles(_Filter)
        Array.Sort(files, 0, files.Length, New FileComparer())

        View.Items.Clear()
        For Each file As System.IO.FileInfo In files
            View.Items.Add(New FileItem(file))
        Next

    End Sub

#End Region

#Region " Node and Item Classes "

    Protected Class FolderNode
        Inherits TreeNode

        Public Sub New(ByVal folder As System.IO.DirectoryInfo)
            MyBase.New()
            _InnerFolder = folder

            Me.Text = _InnerFolder.Name
            ' Indices 1 and 2 select the closed and opened folder icons, in the order
            ' CreateTreeImageList adds them.
            Me.ImageIndex = 1
            Me.SelectedImageIndex = 2

            'force root to be expandable
            Me.Nodes.Add(New TreeNode())
        End Sub

        Protected _InnerFolder As System.IO.DirectoryInfo
        Public ReadOnly Property InnerFolder() As System.IO.DirectoryInfo
            Get
                Return _InnerFolder
            End Get
        End Property

        Protected _Populated As Boolean = False
        Public Property Populated() As Boolean
            Get
                Return _Populated
            End Get
            Set(ByVal Value As Boolean)
                _Populated = Value
            End Set
        End Property
    End Class

    Protected Class RootNode
        Inherits FolderNode

        Public Sub New(ByVal folder As System.IO.DirectoryInfo)
            MyBase.New(folder)
            Me.ImageIndex = 0
            Me.SelectedImageIndex = 0
            Me.Text = ResourceManager.GetString("UI.0019")
        End Sub
    End Class

    Protected Class FileItem
        Inherits System.Windows.Forms.ListViewItem

        Public Sub New(ByVal file As System.IO.FileInfo)
            MyBase.New()
            _InnerFile = file

            ' Index 0 is the first image of View.SmallImageList, which holds FileIcon only when
            ' one was set. Without FileIcon that list has no image at index 0.
            Me.ImageIndex = 0
            Me.Text = _InnerFile.Name
        End Sub

        Protected _InnerFile As System.IO.FileInfo
        Public ReadOnly Property InnerFile() As System.IO.FileInfo
            Get
                Return _InnerFile
            End Get
        End Property
    End Class

#End Region

#Region " Properties "

    ''' <summary>
    ''' Stays empty until DialogAccepted stores a path.
    ''' </summary>
    Protected _FileName As String = ""
    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property

    Public Property Title() As String
        Get
            Return _CommonDialog.HeaderText
        End Get
        Set(ByVal Value As String)
            _CommonDialog.HeaderText = Value
        End Set
    End Property

    Protected _Filter As String = "*.*"
    Public Property Filter() As String
        Get
            Return _Filter
        End Get
        Set(ByVal Value As String)
            _Filter = Value
        End Set
    End Property

    ''' <summary>
    ''' This icon is read only when InitializeDialog is raised, so it must be set before then to
    ''' show in the list.
    ''' </summary>
    Protected _FileIcon As System.Drawing.Icon
    Public Property FileIcon() As System.Drawing.Icon
        Get
            Return _FileIcon
        End Get
        Set(ByVal Value As System.Drawing.Icon)
            _FileIcon = Value
        End Set
    End Property

#End Region

#Region " Create TreeView Image List "

    Protected Sub CreateTreeImageList()
        Dim treeImages As New ImageList()
        treeImages.Images.Add(ResourceManager.GetIcon("MyDevice.ico"))
        treeImages.Images.Add(ResourceManager.GetIcon("ClosedFolder.ico"))
        treeImages.Images.Add(ResourceManager.GetIcon("OpenedFolder.ico"))
        Me.Tree.ImageList = treeImages
    End Sub

#End Region

#Region " Execute "

    Public Function ExecuteDialog(ByVal owner As System.Windows.Forms.Form) As Boolean
        Return _CommonDialog.ExecuteDialog(owner)
    End Function

#End Region

#Region " CommonDialog Handlers "

    Protected Sub _CommonDialog_InitializeDialog() Handles _CommonDialog.InitializeDialog
        SIP.Hide()
        Me.Tree.Focus()

        ' A fresh image list is built on each run, holding at most the one FileIcon that
        ' FileItem's index 0 refers to.
        Dim viewImages As New ImageList()
        If _FileIcon IsNot Nothing Then viewImages.Images.Add(_FileIcon)
        Me.View.SmallImageList = viewImages

        Dim nodeRoot As New RootNode(New DirectoryInfo("\"))
        Me.Tree.Nodes.Add(nodeRoot)
        nodeRoot.Expand()
    End Sub

    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog
        ' Only a selected file counts, so selecting a folder in the tree alone does not allow
        ' acceptance.
        If Me.View.SelectedIndices.Count = 0 Then
            e.Accept = False
        End If
    End Sub

    Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
        ' Takes the first selected index. The empty case was refused in AcceptingDialog.
        Dim selectedItem As FileItem = View.Items(View.SelectedIndices(0))
        _FileName = selectedItem.InnerFile.FullName
    End Sub

#End Region

End Class
