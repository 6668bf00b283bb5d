''' <summary>
''' Base for file and folder nodes, each of which can be relinked to a new parent folder.
''' </summary>
Public MustInherit Class ExplorerFileSystemNode
    Inherits ExplorerNode

    ' Methods
    Public MustOverride Sub Relink(ByVal parentFolder As System.IO.DirectoryInfo)


    ' Constructor
    Public Sub New()
        MyBase.New()
    End Sub

End Class
