' Shows a folder picker whose tree starts at the filesystem root and reports the chosen folder's
' full path. The tree fills lazily: each folder node starts with one empty placeholder child so it
' can be expanded, and its first BeforeExpand replaces that child with the real subfolders,
' sorted. The CommonDialog owned by the form drives the lifecycle. Its InitializeDialog event
' builds the root node, AcceptingDialog refuses acceptance while no node is selected, and
' DialogAccepted copies the selected folder's path into SelectedPath.
Imports System.IO

Public Class FolderBrowserDialog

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
    ''' This handler runs on every expand but reads the disk only once per node, because Populated
    ''' marks nodes already filled. Clearing Nodes drops the placeholder child, so a folder with no
    ''' subfolders ends up with no children. If GetDirectories throws, Populated stays False and the
    ''' next expand tries again.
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

#End Region

#Region " Node Classes "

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

#End Region

#Region " Properties "

    ''' <summary>
    ''' Stays empty until DialogAccepted copies a path in.
    ''' </summary>
    Protected _SelectedPath As String = ""
    Public ReadOnly Property SelectedPath() As String
        Get
            Return _SelectedPath
        End Get
    End Property

    Public Property Description() As String
        Get
            Return _CommonDialog.HeaderText
        End Get
        Set(ByVal Value As String)
            _CommonDialog.HeaderText = Value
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

        ' Expanding the root "\" right away raises BeforeExpand, so its subfolders show without a
        ' click.
        Dim nodeRoot As New RootNode(New DirectoryInfo("\"))
        Me.Tree.Nodes.Add(nodeRoot)
        nodeRoot.Expand()
    End Sub

    Protected Sub _CommonDialog_AcceptingDialog(ByVal sender As Object, ByVal e As CommonDialog.AcceptingDialogEventArgs) Handles _CommonDialog.AcceptingDialog
        If Me.Tree.SelectedNode Is Nothing Then
            e.Accept = False
        End If
    End Sub

    Protected Sub _CommonDialog_DialogAccepted() Handles _CommonDialog.DialogAccepted
        ' Relies on AcceptingDialog having refused acceptance when no node is selected.
        Dim nodeSelected As FolderNode = Tree.SelectedNode
        _SelectedPath = nodeSelected.InnerFolder.FullName
    End Sub

#End Region

End Class
