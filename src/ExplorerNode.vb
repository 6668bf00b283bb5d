''' <summary>
''' A plain TreeNode subclass that the explorer node classes derive from.
''' </summary>
Public Class ExplorerNode
    Inherits System.Windows.Forms.TreeNode

    ' Constructor
    Public Sub New()
        MyBase.New()
    End Sub

End Class
