Imports System.IO

''' <summary>
''' Orders folders by name, ignoring case, for Array.Sort.
''' </summary>
Public Class FolderComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return String.Compare(CType(x, DirectoryInfo).Name, CType(y, DirectoryInfo).Name, True)
    End Function

End Class

''' <summary>
''' Orders files by name, ignoring case, for Array.Sort.
''' </summary>
Public Class FileComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return String.Compare(CType(x, FileInfo).Name, CType(y, FileInfo).Name, True)
    End Function

End Class
