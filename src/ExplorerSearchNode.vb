''' <summary>
''' A tree node labelled from resource UI.0018, drawn with image 3 in both states.
''' </summary>
Public Class ExplorerSearchNode
    Inherits ExplorerNode

    ' Constructors
    Public Sub New()
        MyBase.New()

        Text = ResourceManager.GetString("UI.0018")
        ImageIndex = 3
        SelectedImageIndex = 3
    End Sub

End Class
