Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' Drives AutoBackupService against a scratch folder and checks the files and folders its backups
''' leave behind. Most tests write a settings line with Line, run Pass, and then inspect the backup
''' folder. Write times are set by hand so that a chosen folder or file counts as the oldest, since
''' the expected pruning follows those times. The last test covers ReadTextAtSpecificLine on its
''' own.
''' </summary>
Public Class BackupTests
    Inherits ServiceTestBase

    <Fact>
    Sub ChangedDatabaseRotatesThroughTheCopyCountFolders()
        Dim database As String = Path.Combine(Scratch, "pms1.accdb")
        Dim backup As String = Path.Combine(Scratch, "backup")
        ' A copy count of 2 allows two folders for this database: pms1 and one numbered slot.
        File.WriteAllText(SettingsFile, Line(Scratch & "/pms1", 2, backup))
        File.WriteAllText(database, "first")
        Pass()
        Assert.Equal("first", File.ReadAllText(Path.Combine(backup, "pms1", "pms1.accdb")))

        ' The database has not changed, so a matching copy is found in an existing slot and no new
        ' folder is made.
        Pass()
        Assert.Single(Directory.GetDirectories(backup))

        File.WriteAllText(database, "second")
        Pass()
        ' Changed content goes into the next numbered slot, pms1_01.
        Assert.Equal("second", File.ReadAllText(Path.Combine(backup, "pms1_01", "pms1.accdb")))

        ' Another database's folder in the same backup folder is older still, and stays.
        Directory.CreateDirectory(Path.Combine(backup, "pms2"))
        ' pms2 gets an older write time than pms1, yet it is expected to stay, so only this
        ' database's own slots are rotated.
        Directory.SetLastWriteTime(Path.Combine(backup, "pms2"), New Date(1990, 1, 1))
        Directory.SetLastWriteTime(Path.Combine(backup, "pms1"), New Date(2000, 1, 1))
        File.WriteAllText(database, "third")
        Pass()
        ' The three folders are pms1, pms1_01 and pms2. The oldest pms1 slot, pms1, was emptied
        ' and refilled.
        Assert.Equal(3, Directory.GetDirectories(backup).Length)
        Assert.True(Directory.Exists(Path.Combine(backup, "pms2")))
        Assert.Equal("third", File.ReadAllText(Path.Combine(backup, "pms1", "pms1.accdb")))
        Assert.Equal("second", File.ReadAllText(Path.Combine(backup, "pms1_01", "pms1.accdb")))

        ' An older slot that cannot be deleted, with a locked file inside, ends the pass.
        Dim locked As String = Path.Combine(backup, "pms1_01", "pms1.accdb")
        ' pms1_01 is now the older slot, so it is the one the next copy would replace.
        Directory.SetLastWriteTime(Path.Combine(backup, "pms1_01"), New Date(2000, 1, 1))
        File.WriteAllText(database, "fourth")
        ' An immutable file makes deleting the slot fail with the logged "Directory not empty"
        ' error.
        RunTool("chattr", "+i " & locked)
        Try
            ' The pass runs on a background thread, so a hang fails the 10-second join instead of
            ' stalling the run.
            Dim lockedPass As New Thread(AddressOf Pass) With {.IsBackground = True}
            lockedPass.Start()
            Assert.True(lockedPass.Join(10000))
        Finally
            ' The flag must be cleared, or Dispose could not delete Scratch.
            RunTool("chattr", "-i " & locked)
        End Try
        ' Neither slot changed, so the failed delete ended the pass before any copy was made.
        Assert.Equal("second", File.ReadAllText(locked))
        Assert.Equal("third", File.ReadAllText(Path.Combine(backup, "pms1", "pms1.accdb")))
        Assert.Contains("Error:CheckRealTime:Directory not empty", Log())
    End Sub

    <Fact>
    Sub OldestDatedCopyIsDeletedWhenTheCopyCountIsReached()
        Dim backup As String = Path.Combine(Scratch, "backup")
        Directory.CreateDirectory(backup)
        File.WriteAllText(Path.Combine(Scratch, "pms1.accdb"), "db")
        Dim copies() As String = {"a_pms1.accdb", "b_pms1.accdb", "c_pms1.accdb"}
        For Each copy In copies
            File.WriteAllText(Path.Combine(backup, copy), copy)
        Next
        ' Only b has an old write time, so b is the oldest of the three copies.
        File.SetLastWriteTime(Path.Combine(backup, "b_pms1.accdb"), New Date(2000, 1, 1))
        File.WriteAllText(SettingsFile, Line(Scratch & "/pms1", 3, backup))
        ' With three copies already present and a count of 3, the oldest must go before the new
        ' copy.
        Pass()
        Assert.False(File.Exists(Path.Combine(backup, "b_pms1.accdb")))
        Assert.True(File.Exists(Path.Combine(backup, "a_pms1.accdb")))
        Assert.True(File.Exists(Path.Combine(backup, "c_pms1.accdb")))
    End Sub

    <Fact>
    Sub DatedBackupCopiesEachPmsDatabaseAndPrunesTheOldest()
        Dim database As String = Path.Combine(Install, "pmstest.accdb")
        Dim dated As String = Path.Combine(Scratch, "PMSAutoBackup")
        Directory.CreateDirectory(dated)
        ' Dated copies are named with two six-digit groups, then the database file name.
        File.WriteAllText(Path.Combine(dated, "010100_000000_pmstest.accdb"), "old")
        File.SetLastWriteTime(Path.Combine(dated, "010100_000000_pmstest.accdb"), New Date(2000, 1, 1))
        File.WriteAllText(Path.Combine(dated, "020100_000000_pmstest.accdb"), "newer")
        ' Backup is not allowed on this line, so Pass itself copies nothing. Only the count of 2
        ' matters for the dated backup.
        File.WriteAllText(SettingsFile, Line(Scratch & "/pms1", 2, Scratch & "/backup", "FALSE"))
        File.WriteAllText(database, "db")
        Try
            Pass()
            Service.PmsAutoBackup_230818_1(Win(Scratch) & "\")
        Finally
            ' Install is shared by every test, so the database is removed even when the call
            ' throws.
            File.Delete(database)
        End Try
        ' Two copies plus the new one exceed the count of 2, so the older copy is pruned.
        Assert.False(File.Exists(Path.Combine(dated, "010100_000000_pmstest.accdb")))
        Assert.True(File.Exists(Path.Combine(dated, "020100_000000_pmstest.accdb")))
        ' The only other file with the dated pattern is the new copy.
        Dim copy As String = Assert.Single(Directory.GetFiles(dated, "??????_??????_pmstest.accdb"), Function(f) Not f.Contains("020100_000000"))
        Assert.Equal("db", File.ReadAllText(copy))
    End Sub

    <Fact>
    Sub FullBackupCopiesTheListedFilesIntoANewFolder()
        Dim names() As String = {"list1.test", "list2.test"}
        ' Configuring the main path first makes the Operation folder that the list file goes into.
        Service.PmsMainPathConfigure()
        File.WriteAllText(Path.Combine(Install, "Operation", "FileListAutoBackup.txt"), String.Join(",", names))
        For Each name In names
            File.WriteAllText(Path.Combine(Install, name), name)
        Next
        ' Folders that already match P*_* are recorded, so Except leaves only the folder this
        ' backup made.
        Dim before() As String = Directory.GetDirectories(Install, "P*_*")
        Try
            Service.PmsAutoBackup_Old()
        Finally
            For Each name In names
                File.Delete(Path.Combine(Install, name))
            Next
        End Try
        Dim folder As String = Assert.Single(Directory.GetDirectories(Install, "P*_*").Except(before))
        Try
            For Each name In names
                Assert.Equal(name, File.ReadAllText(Path.Combine(folder, name)))
            Next
        Finally
            ' The new folder sits in the shared install folder, so it is always removed.
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Sub ReadTextAtSpecificLineGivesTheLineTheLastOrNothing()
        Dim textFile As String = Path.Combine(Scratch, "lines.txt")
        File.WriteAllLines(textFile, {"zero", "one", "two"})
        ' Lines are counted from zero, so index 1 gives "one".
        Assert.Equal("one", Service.ReadTextAtSpecificLine(textFile, 1))
        ' An index past the end gives the last line rather than an error.
        Assert.Equal("two", Service.ReadTextAtSpecificLine(textFile, 9))
        Assert.Equal("", Service.ReadTextAtSpecificLine(Path.Combine(Scratch, "none.txt"), 0))
    End Sub
End Class
