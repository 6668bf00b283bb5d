''' <summary>
''' A folder node for the top of the tree, showing image 0 whether or not it is selected.
''' </summary>
Public Class ExplorerRoot
    Inherits ExplorerFolder

    ' Constructor
    Public Sub New(ByVal folder As System.IO.DirectoryInfo)
        MyBase.New(folder)

        ImageIndex = 0
        SelectedImageIndex = 0
    End Sub

End Class
