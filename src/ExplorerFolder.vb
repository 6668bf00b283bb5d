Public Class ExplorerFolder
    Inherits ExplorerFileSystemNode

    ' Properties
    Protected _InnerFolder As System.IO.DirectoryInfo
    Public ReadOnly Property InnerFolder() As System.IO.DirectoryInfo
        Get
            Return _InnerFolder
        End Get
    End Property

    ' This variable is used to check if the children nodes of the tree view item have already been populated or not
    Protected _Populated As Boolean = False
    Public Property Populated() As Boolean
        Get
            Return _Populated
        End Get
        Set(ByVal Value As Boolean)
            _Populated = Value
        End Set
    End Property


    ' Constructor
    Public Sub New(ByVal folder As System.IO.DirectoryInfo)
        MyBase.New()

        _InnerFolder = folder

        Text = _InnerFolder.Name
        ' The folder uses separate icons for its unselected and selected states.
        ImageIndex = 1
        SelectedImageIndex = 2

        ' The dummy child makes the tree show an expand marker before the folder is read; whoever
        ' fills the subtree must replace it and set Populated.
        Nodes.Add(New System.Windows.Forms.TreeNode) ' Placeholder for the future subtree which will be constructed dynamically
    End Sub


    ' Methods
    Public Overrides Sub Relink(ByVal parentFolder As System.IO.DirectoryInfo)
        ' The new path is the new parent plus the same name. Parent \Cards\Work and name Bank give
        ' \Cards\Work\Bank. Text is untouched; the children of a populated folder are relinked
        ' under the new path in turn, down to the deepest folder read.
        _InnerFolder = New System.IO.DirectoryInfo(System.IO.Path.Combine(parentFolder.FullName, _InnerFolder.Name))
        If _Populated Then
            For Each child As ExplorerFileSystemNode In Nodes
                child.Relink(_InnerFolder)
            Next
        End If
    End Sub
End Class
