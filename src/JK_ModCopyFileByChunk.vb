Imports System.IO
Module JK_ModCopyFileByChunk
    ''' <summary>
    ''' Copies SourceFile over DestFile ChunkSize bytes at a time (0: 1 MiB). The source is opened
    ''' with FileShare.ReadWrite, so a database that is open elsewhere still copies.
    ''' </summary>
    Sub CopyFileByChunk(ByVal SourceFile As String, ByVal DestFile As String, ByVal ChunkSize As Integer)
        If ChunkSize <= 0 Then ChunkSize = 1048576
        Dim buffer(ChunkSize - 1) As Byte
        Using src As New FileStream(SourceFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
              dest As New FileStream(DestFile, FileMode.Create, FileAccess.Write)
            Dim count As Integer = src.Read(buffer, 0, ChunkSize)
            Do While count > 0
                dest.Write(buffer, 0, count)
                count = src.Read(buffer, 0, ChunkSize)
            Loop
        End Using
    End Sub
    ''' <summary>
    ''' True when a subfolder of BackupFolder already holds a file of SourceFile's name with the
    ''' same length and bytes, so no new copy is needed. False when SourceFile is missing.
    ''' </summary>
    Function JK_CheckBeforeBackup(ByVal BackupFolder As String, ByVal SourceFile As String, ByVal ChunkSize As Integer) As Boolean
        If Not File.Exists(SourceFile) Then Return False
        If ChunkSize <= 0 Then ChunkSize = 1048576
        Dim source As New FileInfo(SourceFile)
        For Each subFolder In Directory.GetDirectories(BackupFolder)
            Dim backup As New FileInfo(Path.Combine(subFolder, source.Name))
            If backup.Exists AndAlso backup.Length = source.Length AndAlso SameBytes(source.FullName, backup.FullName, ChunkSize) Then
                Return True
            End If
        Next
        Return False
    End Function
    Private Function SameBytes(ByVal FirstFile As String, ByVal SecondFile As String, ByVal ChunkSize As Integer) As Boolean
        Dim firstBuffer(ChunkSize - 1) As Byte
        Dim secondBuffer(ChunkSize - 1) As Byte
        Using first As New FileStream(FirstFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
              second As New FileStream(SecondFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim count As Integer = first.Read(firstBuffer, 0, ChunkSize)
            Do While count > 0
                ' FileStream.Read on a local file fills the buffer up to the end of the file, so
                ' both reads give the same count while the lengths match.
                second.Read(secondBuffer, 0, count)
                For i = 0 To count - 1
                    If firstBuffer(i) <> secondBuffer(i) Then Return False
                Next
                count = first.Read(firstBuffer, 0, ChunkSize)
            Loop
        End Using
        Return True
    End Function
End Module
