' Stand-in for the third-party FastDirectorySearch file enumerator (not served by NuGet): a small
' replacement over System.IO with only the members the browser calls.
Imports System.IO

Public Class FileData
    Public ReadOnly Name As String
    Public ReadOnly Path As String

    Friend Sub New(filePath As String)
        Path = filePath
        Name = IO.Path.GetFileName(filePath)
    End Sub
End Class

Public Module FastDirectoryEnumerator
    Public Function EnumerateFiles(path As String, Optional searchPattern As String = "*", Optional searchOption As SearchOption = SearchOption.TopDirectoryOnly) As IEnumerable(Of FileData)
        Return Directory.EnumerateFiles(path, searchPattern, searchOption).Select(Function(f) New FileData(f))
    End Function
End Module
