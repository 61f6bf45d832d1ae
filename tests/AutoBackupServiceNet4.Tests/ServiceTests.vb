Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Tests service startup, the main path read from the registry, settings passes, the timer interval
''' and CreateLocationFile. A named pipe made with mkfifo stands where a database file would be. A
''' copy from it blocks until Release writes to the pipe, so a test can act while a pass is still
''' copying.
''' </summary>
Public Class ServiceTests
    Inherits ServiceTestBase

    <Fact>
    Sub OnStartRenamesTheOldLogBacksUpAndStartsTheTimer()
        ' Reading from the pipe blocks until Release writes, as copying a large database would.
        RunTool("mkfifo", Path.Combine(Scratch, "pms1.accdb"))
        File.WriteAllText(SettingsFile, Line(Scratch & "/pms1", 3, Scratch & "/backup"))
        Directory.CreateDirectory(LogFolder)
        File.WriteAllText(Path.Combine(LogFolder, "AutoBackupServiceLogFile.txt"), "earlier run")

        ' OnStart returns while the first pass still copies the database.
        Dim start As New Thread(Sub() CallHidden("OnStart", New Object() {New String() {}}))
        start.Start()
        ' The join comes before Release, so it proves that OnStart returned while the copy was
        ' still waiting.
        Dim returned As Boolean = start.Join(10000)
        Assert.True(Release(Path.Combine(Scratch, "pms1.accdb"), Path.Combine(Scratch, "backup", "pms1"), "db"))
        Assert.True(returned)
        ' This empty block waits until no other thread holds the lock on Service.
        SyncLock Service
        End SyncLock

        Assert.Equal("db", File.ReadAllText(Path.Combine(Scratch, "backup", "pms1", "pms1.accdb")))
        ' The earlier log is kept under a name with a six-digit_six-digit prefix.
        Dim renamed As String = Assert.Single(Directory.GetFiles(LogFolder, "??????_??????_AutoBackupServiceLogFile.txt"))
        Assert.Equal("earlier run", File.ReadAllText(renamed))
        Assert.Contains("pms1.accdb:File Copy Success.", Log())
        Assert.True(Timer.Enabled)
    End Sub

    <Fact>
    Sub MainPathFollowsTheFirstSubkeysAndDropsTheLast()
        Dim key As String = "SOFTWARE\RegistrySetValueForMyOperator"
        ' The subkeys are nested A, B, C. The expected path uses the first two and drops C.
        Registry.LocalMachine.CreateSubKey(key & "\A\B\C").Close()
        Try
            ' Lowercasing makes the comparison ignore the case of the key names.
            Assert.Equal("a\b", Service.JK_ReadPmswPath().ToLower())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(key)
        End Try
        ' Even after the key is gone, configuring the main path still creates the log folder.
        Service.PmsMainPathConfigure()
        Assert.True(Directory.Exists(LogFolder))
    End Sub

    <Fact>
    Sub SettingsPassBacksUpEachLineAndLogsAMissingOrEmptyFile()
        File.WriteAllText(Path.Combine(Scratch, "pms1.accdb"), "one")
        File.WriteAllText(Path.Combine(Scratch, "pms2.accdb"), "two")
        File.WriteAllLines(SettingsFile, {Line(Scratch & "/pms1", 3, Scratch & "/backup"), Line(Scratch & "/pms2", 3, Scratch & "/backup")})
        Pass()
        Assert.Equal("one", File.ReadAllText(Path.Combine(Scratch, "backup", "pms1", "pms1.accdb")))
        Assert.Equal("two", File.ReadAllText(Path.Combine(Scratch, "backup", "pms2", "pms2.accdb")))

        Directory.Delete(Path.Combine(Scratch, "backup"), True)
        ' Nothing stands for a deleted settings file and "" for an empty one. Both must log the
        ' same message.
        For Each content In {Nothing, ""}
            If content Is Nothing Then File.Delete(SettingsFile) Else File.WriteAllText(SettingsFile, content)
            ' The log is cleared each round, so Contains checks only this round's output.
            Directory.Delete(LogFolder, True)
            Pass()
            Assert.Contains("Auto Backup Location Setting Not Found.", Log())
        Next
        Assert.False(Directory.Exists(Path.Combine(Scratch, "backup")))
    End Sub

    <Fact>
    Sub SettingsLineThatIsSwitchedOffOrShortCopiesNothing()
        File.WriteAllText(Path.Combine(Scratch, "pms1.accdb"), "db")
        ' The first line is switched off. The second stops after three fields.
        File.WriteAllLines(SettingsFile, {Line(Scratch & "/pms1", 3, Scratch & "/backup", "FALSE"), "pmsw|PMS|60"})
        Pass()
        Dim logText As String = Log()
        Assert.Contains("Auto Backup not allowed", logText)
        For Each field In {3, 4, 5, 6}
            ' Each missing field, from 3 to 6, is logged under its own PmsAutoBackupInit tag.
            Assert.Contains(":PmsAutoBackupInit" & field & ":", logText)
        Next
        ' The backup folder still exists but holds no copy.
        Assert.True(Directory.Exists(Path.Combine(Scratch, "backup")))
        Assert.Empty(Directory.GetDirectories(Path.Combine(Scratch, "backup")))
    End Sub

    <Fact>
    Sub TimerTakesTheFirstLinesMinutesAndEachTickReadsTheSettingsAgain()
        Pass()
        ' With no settings file, the interval is 2 minutes (120000 ms).
        Assert.Equal(120000, Timer.Interval)

        File.WriteAllText(Path.Combine(Scratch, "pms1.accdb"), "db")
        File.WriteAllText(SettingsFile, Line(Scratch & "/pms1", 3, Scratch & "/backup").Replace("|60|", "|abc|"))
        Pass()
        ' A minutes field that is not a number, "abc", falls back to 60 minutes, 60 × 60000 =
        ' 3600000 ms.
        Assert.Equal(3600000, Timer.Interval)

        File.WriteAllText(SettingsFile, Line(Scratch & "/pms1", 3, Scratch & "/backup").Replace("|60|", "|5|"))
        CallHidden("TimerFired", Nothing, Nothing)
        ' A tick rereads the settings: 5 minutes gives 300000 ms, and the timer is enabled again.
        Assert.Equal(300000, Timer.Interval)
        Assert.True(Timer.Enabled)

        ' A tick that comes while a pass still copies is skipped.
        File.Delete(Path.Combine(Scratch, "pms1.accdb"))
        RunTool("mkfifo", Path.Combine(Scratch, "pms1.accdb"))
        Dim first As New Thread(Sub() CallHidden("TimerFired", Nothing, Nothing))
        first.Start()
        ' Backup/pms1 already holds "db", so the pipe's new content goes to pms1_01, where the
        ' first tick blocks.
        Assert.True(SpinWait.SpinUntil(Function() Directory.Exists(Path.Combine(Scratch, "backup", "pms1_01")), 10000))
        Dim second As New Thread(Sub() CallHidden("TimerFired", Nothing, Nothing))
        second.Start()
        ' The second tick must return within 5 seconds while the first is still blocked.
        Dim skipped As Boolean = second.Join(5000)
        Release(Path.Combine(Scratch, "pms1.accdb"), Path.Combine(Scratch, "backup", "pms1_01"), "copied")
        first.Join()
        Assert.True(skipped)
        Assert.Equal("copied", File.ReadAllText(Path.Combine(Scratch, "backup", "pms1_01", "pms1.accdb")))
        ' No pms1_02 means the skipped tick made no copy of its own.
        Assert.False(Directory.Exists(Path.Combine(Scratch, "backup", "pms1_02")))
    End Sub

    <Fact>
    Sub CreateLocationFileWritesTheTwoLineExample()
        Service.PmsMainPathConfigure()
        Service.CreateLocationFile()
        Dim lines() As String = File.ReadAllLines(SettingsFile)
        Assert.Equal(2, lines.Length)
        For i = 0 To 1
            ' Each line splits on "|PMS|" into six fields. Field 3 is the database path and field
            ' 5 the allowed flag.
            Dim fields() As String = Split(lines(i), "|PMS|")
            Assert.Equal(6, fields.Length)
            Assert.EndsWith("pms" & (i + 1), fields(3))
            Assert.Equal("TRUE", fields(5))
        Next
    End Sub
End Class
