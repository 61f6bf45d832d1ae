' Stand-in for the Windows Script Host Object Model (IWshRuntimeLibrary), a COM library that
' does not exist here. It holds only the members that AutoBackupService.CheckRealTime calls and
' does their work over System.IO.
Imports System.IO

Public Class FileSystemObject
    Public Function FolderExists(ByVal FolderSpec As String) As Boolean
        Return Directory.Exists(FolderSpec)
    End Function

    Public Function GetFolder(ByVal FolderPath As String) As Folder
        Return New Folder(New DirectoryInfo(FolderPath))
    End Function
End Class

Public Class Folder
    Private ReadOnly info As DirectoryInfo

    Friend Sub New(ByVal info As DirectoryInfo)
        Me.info = info
    End Sub

    Public ReadOnly Property Type As String
        Get
            Return "File Folder"
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return info.Name
        End Get
    End Property

    Public ReadOnly Property DateCreated As Date
        Get
            Return info.CreationTime
        End Get
    End Property

    Public ReadOnly Property DateLastModified As Date
        Get
            Return info.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property SubFolders As Folder()
        Get
            Return Array.ConvertAll(info.GetDirectories(), Function(d) New Folder(d))
        End Get
    End Property

    Public Sub Delete(ByVal Force As Boolean)
        info.Delete(True)
    End Sub
End Class
