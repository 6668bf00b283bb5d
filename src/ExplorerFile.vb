''' <summary>
''' A tree node that stands for one file. It keeps the FileInfo and the CardHeader opened from that
''' file. The header's template supplies the node's icon, and the label is the file name without its
''' extension. Relink only points the node at the same file name under a new parent folder.
''' </summary>
Public Class ExplorerFile
    Inherits ExplorerFileSystemNode

    ' Properties
    Protected _InnerFile As System.IO.FileInfo
    Public ReadOnly Property InnerFile() As System.IO.FileInfo
        Get
            Return _InnerFile
        End Get
    End Property

    Protected _InnerCardHeader As CardHeader
    Public ReadOnly Property InnerCardHeader() As CardHeader
        Get
            Return _InnerCardHeader
        End Get
    End Property


    ' Constructor
    Public Sub New(ByVal file As System.IO.FileInfo)
        MyBase.New()

        _InnerFile = file
        ' The header is read here, once, because the two image indexes below come from its
        ' template.
        _InnerCardHeader = CardHeader.OpenHeader(_InnerFile.FullName)

        ' The extension is dropped for display, so "Visa.ccd" shows as "Visa".
        Text = System.IO.Path.GetFileNameWithoutExtension(_InnerFile.Name)
        ImageIndex = _InnerCardHeader.Template.ImageIndex
        SelectedImageIndex = _InnerCardHeader.Template.ImageIndex
    End Sub


    ' Methods
    Public Overrides Sub Relink(ByVal parentFolder As System.IO.DirectoryInfo)
        ' Only the path changes. Text and the header read at construction stay as they were, so
        ' the label and icon survive a move.
        _InnerFile = New System.IO.FileInfo(System.IO.Path.Combine(parentFolder.FullName, _InnerFile.Name))
    End Sub

End Class
