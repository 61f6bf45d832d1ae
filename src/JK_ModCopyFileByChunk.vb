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
        Dim sourceBuffer(ChunkSize - 1) As Byte
        Dim backupBuffer(ChunkSize - 1) As Byte
        Dim source As New FileInfo(SourceFile)
        For Each subFolder In Directory.GetDirectories(BackupFolder)
            Dim backup As New FileInfo(Path.Combine(subFolder, source.Name))
            If backup.Exists AndAlso backup.Length = source.Length Then
                Dim same As Boolean = True
                Using src As New FileStream(source.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                      dest As New FileStream(backup.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim count As Integer = src.Read(sourceBuffer, 0, ChunkSize)
                    Do While same AndAlso count > 0
                        ' A local file fills the buffer up to its end, so both reads give the same
                        ' count while the lengths match.
                        dest.Read(backupBuffer, 0, count)
                        For i = 0 To count - 1
                            If sourceBuffer(i) <> backupBuffer(i) Then same = False
                        Next
                        count = src.Read(sourceBuffer, 0, ChunkSize)
                    Loop
                End Using
                If same Then Return True
            End If
        Next
        Return False
    End Function
End Module
