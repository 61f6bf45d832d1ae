Imports System.IO
''' <summary>
''' Orders FileInfo items by CreationTime, oldest first, so files(0) is the oldest copy.
''' </summary>
Public Class ClsCompareInfoAscending
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return Date.Compare(CType(x, FileInfo).CreationTime, CType(y, FileInfo).CreationTime)
    End Function
End Class
