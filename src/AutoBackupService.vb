' Runs as a Windows service that periodically copies Access database files into rotating backup
' folders. A base folder read from the registry, or the install folder, locates a settings file
' whose lines, split on "|PMS|", name each database, its backup folder, a slot count and whether
' backup is allowed; the first line also sets the timer interval. OnStart and each System.Timers
' tick run the same two steps, PmsMainPathConfigure then PmsAutoBackupConfigure, under a lock on
' the instance. InitTimer replaces the timer when a pass copies a file or finds no settings, so a
' changed interval takes effect. Class fields carry paths, the interval and the slot count between
' these calls, and every step appends to a log under Operation\AutoBackupServiceLog.
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Public Class AutoBackupService

    Dim folderPath As String = ""
    Dim folderPathOperation As String = ""
    Dim AutoBackupServiceLocationFilePath As String = ""
    Dim InstallPath As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Base folder from the registry, with the last path segment removed; it falls back to the
    ''' install folder when the registry yields nothing.
    ''' </summary>
    Dim pmspath As String = ""
    ''' <summary>
    ''' Set only on the install-folder fallback, and then stripped of a "\PMSAUTOBACKUP" segment;
    ''' CreateLocationFile builds its paths from it.
    ''' </summary>
    Dim pmspath1 As String = ""
    Dim AutoBackupServiceLogPath As String = ""
    Dim AutoBackupServiceLogFile As String = ""
    ''' <summary>
    ''' Timer period in milliseconds. It is reset to 0 on every pass and set again from the first
    ''' settings line; InitTimer turns a 0 into 120000.
    ''' </summary>
    Dim runningInterval As Integer = 0
    ''' <summary>
    ''' Slot count for the backup being run. It is overwritten by each settings line before that
    ''' line's copy, so each database uses its own count.
    ''' </summary>
    Dim nooffile As Integer = 10
    ''' <summary>
    ''' Replaced, not reconfigured, by every InitTimer call.
    ''' </summary>
    Dim t As New Timers.Timer
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' The start runs on a pool thread, so OnStart returns within the service start timeout. It
        ' holds the lock that TimerFired takes, so no tick overlaps the first pass.
        ThreadPool.QueueUserWorkItem(
            Sub(state)
                SyncLock Me
                    Try
                        ' This must run before the log name is built, because it sets
                        ' AutoBackupServiceLogPath.
                        PmsMainPathConfigure()
                        AutoBackupServiceLogFile = AutoBackupServiceLogPath & "AutoBackupServiceLogFile.txt"
                        If File.Exists(AutoBackupServiceLogFile) Then
                            ' Keeps the previous run's log under a timestamped name, e.g.
                            ' "150318_093000_AutoBackupServiceLogFile.txt", so each start begins a
                            ' fresh log.
                            File.Move(AutoBackupServiceLogFile, AutoBackupServiceLogPath & Format(Now, "ddMMyy_HHmmss") & "_AutoBackupServiceLogFile.txt")
                        End If
                        PmsAutoBackupConfigure()
                    Catch ex As Exception
                    End Try
                    ' Runs even if configuration threw, so the service always gets a timer; with
                    ' no interval read it ticks every 2 minutes.
                    InitTimer()
                End SyncLock
            End Sub)
    End Sub
    Protected Overrides Sub OnStop()
    End Sub
    Private Sub TimerFired(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        ' A tick that comes while a pass still runs is skipped, so passes never overlap.
        If Not Monitor.TryEnter(Me) Then Exit Sub
        Try
            ' Re-reading the registry on every tick picks up a moved base folder without a service
            ' restart.
            PmsMainPathConfigure()
            PmsAutoBackupConfigure()
        Catch ex As Exception

        Finally
            Monitor.Exit(Me)
        End Try
    End Sub
    Sub PmsMainPathConfigure()
        Try
            pmspath = JK_ReadPmswPath("RegistrySetValueForMyOperator", "")
        Catch ex As Exception
            ' On the first pass the log file name may still be empty; WriteToTextFile then catches
            ' its own failure, so this log line is lost rather than thrown.
            WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :PmsMainPathConfigure1:" & ex.ToString, 1)
        End Try
        If pmspath = "" Then
            pmspath = InstallPath
            pmspath1 = InstallPath
        End If
        ' Clearing these makes each pass depend only on the current settings file: if the first
        ' line gives no interval, InitTimer falls back to 2 minutes.
        runningInterval = 0
        nooffile = 0
        folderPath = pmspath & "\"
        folderPathOperation = pmspath & "\Operation\"
        AutoBackupServiceLocationFilePath = pmspath & "\"
        If pmspath1.ToUpper.Contains("\PMSAUTOBACKUP") Then
            pmspath1 = Replace(pmspath1.ToUpper, "\PMSAUTOBACKUP", "\")
            If AutoBackupServiceLocationFilePath.Contains("\\") Then
                pmspath1 = Replace(pmspath1.ToUpper, "\\", "\")
            End If
        End If
        ' Looks for the settings file one level above a "PMSAutoBackup" folder. E.g.
        ' "C:\App\PMSAutoBackup\" becomes "C:\APP\\" and then "C:\APP\"; the result is
        ' upper-cased, which Windows paths tolerate.
        If AutoBackupServiceLocationFilePath.ToUpper.Contains("\PMSAUTOBACKUP") Then
            AutoBackupServiceLocationFilePath = Replace(AutoBackupServiceLocationFilePath.ToUpper, "\PMSAUTOBACKUP", "\")
            If AutoBackupServiceLocationFilePath.Contains("\\") Then
                AutoBackupServiceLocationFilePath = Replace(AutoBackupServiceLocationFilePath.ToUpper, "\\", "\")
            End If
        End If
        ' The Operation folder is created first because the log folder lives inside it.
        If Not Directory.Exists(folderPathOperation) Then
            Directory.CreateDirectory(folderPathOperation)
        End If
        AutoBackupServiceLogPath = folderPathOperation & "\AutoBackupServiceLog\"
        If Not Directory.Exists(AutoBackupServiceLogPath) Then
            Directory.CreateDirectory(AutoBackupServiceLogPath)
        End If
    End Sub
    ''' <summary>
    ''' Writes a two-line settings file in the format PmsAutoBackupInit parses: interval 1 minute, 5
    ''' slots, databases "pms1" and "pms2" under pmspath1, backups into its MyBackup folder, backup
    ''' allowed.
    ''' </summary>
    Sub CreateLocationFile()
        Dim ss As String = ""
        ss = "pmsw|PMS|1|PMS|5|PMS|" & pmspath1 & "pms1|PMS|" & pmspath1 & "\MyBackup|PMS|TRUE"
        ' Mode 0 writes the first line with no leading line break, and mode 1 puts the second on
        ' its own line. Both calls append, so an existing file grows rather than being replaced.
        WriteToTextFile(AutoBackupServiceLocationFilePath & "AutoBackupServiceLocation.txt", ss, 0)
        ss = "pmsw|PMS|1|PMS|5|PMS|" & pmspath1 & "pms2|PMS|" & pmspath1 & "\MyBackup|PMS|TRUE"
        WriteToTextFile(AutoBackupServiceLocationFilePath & "AutoBackupServiceLocation.txt", ss, 1)
    End Sub
    ''' <summary>
    ''' Chooses how to read the settings file by its line count: several lines are processed one by
    ''' one with their index, one line is passed whole, and a missing, empty or unreadable file only
    ''' restarts the timer.
    ''' </summary>
    Sub PmsAutoBackupConfigure()
        Try
            AutoBackupServiceLogFile = AutoBackupServiceLogPath & "AutoBackupServiceLogFile.txt"
            If Not File.Exists(AutoBackupServiceLocationFilePath & "AutoBackupServiceLocation.txt") Then
                WriteToTextFile(AutoBackupServiceLogFile, "                                                    ", 1)
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":PMS Auto Backup Start-----------", 1)
                ' The interval was reset to 0 by PmsMainPathConfigure, so with no settings the
                ' timer is rebuilt to tick every 2 minutes and retry.
                InitTimer()
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":Auto Backup Location Setting Not Found.----------", 1)
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":PMS Auto Backup End-----------", 1)
                Exit Sub
            End If
            Dim nooflinecurrent As Integer = 0
            ' ReturNoOfLine returns 0 when the file cannot be read, which sends the pass to the
            ' final branch.
            nooflinecurrent = ReturNoOfLine(AutoBackupServiceLocationFilePath & "AutoBackupServiceLocation.txt")
            WriteToTextFile(AutoBackupServiceLogFile, "                                                    ", 1)
            If nooflinecurrent > 1 Then
                Dim pmsStringAutoBackup() As String = ReadAllLinesTextFile(AutoBackupServiceLocationFilePath & "AutoBackupServiceLocation.txt")
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":PMS Auto Backup Start-----------", 1)
                For i = 0 To pmsStringAutoBackup.Length - 1
                    ' The index matters: only index 0 sets the timer interval, so the first line
                    ' governs the schedule for all databases.
                    PmsAutoBackupInit(pmsStringAutoBackup(i), i)
                Next
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":PMS Auto Backup End-----------", 1)
            ElseIf nooflinecurrent = 1 Then
                Dim PmsAutoBackupStr As String = ""
                ' With one line, ReadTextFile returns the whole text, including any trailing line
                ' break, as the single entry.
                PmsAutoBackupStr = ReadTextFile(AutoBackupServiceLocationFilePath & "AutoBackupServiceLocation.txt")
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":PMS Auto Backup Start-----------", 1)
                PmsAutoBackupInit(PmsAutoBackupStr, 0)
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":PMS Auto Backup End-----------", 1)
            Else
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":PMS Auto Backup Start-----------", 1)
                InitTimer()
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":Auto Backup Location Setting Not Found.----------", 1)
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":PMS Auto Backup End-----------", 1)
            End If
        Catch ex As Exception
            WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :PmsAutoBackupConfigure:" & ex.ToString, 1)
        End Try

    End Sub
    Function ReadTextAtSpecificLine(ByVal filename As String, ByVal searchval As Integer) As String
        Dim rtnstring As String
        If File.Exists(filename) Then
            Dim MyStreamReader As New StreamReader(filename)
            Dim data As String = ""
            Dim linecounter As Integer
            linecounter = 0
            Do While MyStreamReader.Peek() >= 0
                data = MyStreamReader.ReadLine()
                If searchval = linecounter Then
                    MyStreamReader.Close()
                    rtnstring = data
                    Return rtnstring
                End If
                linecounter += 1
            Loop
            MyStreamReader.Close()
            rtnstring = data
        Else
            rtnstring = ""
        End If
        Return rtnstring
    End Function
    ''' <summary>
    ''' Parses one settings line split on "|PMS|" into fields 0 source, 1 interval in minutes, 2
    ''' slot count, 3 database path, 4 backup folder and 5 an allow flag, then runs the backup if
    ''' allowed. Each field is read in its own Try, so a short line logs the missing field and keeps
    ''' that field's default.
    ''' </summary>
    Sub PmsAutoBackupInit(ByVal PmsAutoBackupStr As String, ByVal index As Integer)
        Try
            Dim aSourceLocation As String = ""
            Dim aDestinationLocation As String = ""
            Dim aDestinationBackupLocation As String = ""
            Dim aPmsInBackup As Boolean = False
            Dim aBackupStr() As String
            ' A line without the separator, e.g. a blank line, keeps every default: the database
            ' becomes pmspath plus ".accdb", and with the flag False nothing is copied.
            If PmsAutoBackupStr.Contains("|PMS|") = True Then
                aBackupStr = Split(PmsAutoBackupStr, "|PMS|")
                Try
                    aSourceLocation = aBackupStr(0)
                Catch ex As Exception
                    WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :PmsAutoBackupInit1:" & ex.ToString, 1)
                End Try
                If index = 0 Then
                    Try
                        ' Val reads a leading number and gives 0 for empty or non-numeric text;
                        ' e.g. "1" becomes 60000 ms below and "" becomes one hour.
                        runningInterval = Val(aBackupStr(1))
                    Catch ex As Exception
                        WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :PmsAutoBackupInit2:" & ex.ToString, 1)
                    End Try
                    If runningInterval = 0 Then
                        runningInterval = 3600000
                    Else
                        runningInterval = runningInterval * 60000
                    End If
                    If nooffile = 0 Then
                        nooffile = 10
                    End If
                End If
                Try
                    ' The slot count is taken from every line, not just the first; e.g. "5" allows
                    ' five backup folders for this database.
                    nooffile = Val(aBackupStr(2))
                Catch ex As Exception
                    WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :PmsAutoBackupInit3:" & ex.ToString, 1)
                End Try
                Try
                    aDestinationLocation = aBackupStr(3)
                Catch ex As Exception
                    WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :PmsAutoBackupInit4:" & ex.ToString, 1)
                End Try
                Try
                    aDestinationBackupLocation = aBackupStr(4)
                Catch ex As Exception
                    WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :PmsAutoBackupInit5:" & ex.ToString, 1)
                End Try
                Try
                    ' Convert.ToBoolean accepts only "true" or "false" text; anything else throws
                    ' and is treated as not allowed.
                    aPmsInBackup = Convert.ToBoolean(aBackupStr(5).ToLower)
                Catch ex As Exception
                    WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :PmsAutoBackupInit6:" & ex.ToString, 1)
                    aPmsInBackup = False
                End Try
            End If
            If aDestinationLocation = "" Then
                aDestinationLocation = pmspath
            End If
            If aDestinationBackupLocation = "" Then
                aDestinationBackupLocation = pmspath
            Else
                ' A configured backup folder is created here. The pmspath fallback is assumed to
                ' exist already, since PmsMainPathConfigure works inside it.
                If Not Directory.Exists(aDestinationBackupLocation) Then
                    Directory.CreateDirectory(aDestinationBackupLocation)
                End If
            End If
            aDestinationBackupLocation = aDestinationBackupLocation & "\"
            If Not aDestinationLocation.ToUpper.Contains(".ACCDB") Then
                ' The setting may name the database with or without the extension; e.g. "C:\Xpms1"
                ' becomes "C:\Xpms1.accdb".
                aDestinationLocation = aDestinationLocation & ".accdb"
            End If
            WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":Backup File:" & aDestinationLocation & "-----------", 1)
            If aPmsInBackup = True Then
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":Auto Back Up Process Start-----------", 1)
                PmsAutoBackupProcess(aDestinationLocation, aDestinationBackupLocation)
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":Auto Back Up Process End-----------", 1)
            Else
                WriteToTextFile(AutoBackupServiceLogFile, "-----------" & Format(Now, "dd/MM/yyyy hh:mm:ss tt") & ":Auto Backup not allowed-----------", 1)
            End If

        Catch ex As Exception
            WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " Backup Init:" & ex.ToString, 1)
        End Try


    End Sub
    ''' <summary>
    ''' Applies the file-count limit in the backup folder, hands the copy to CheckRealTime, then
    ''' restarts the timer so a new interval from the settings applies.
    ''' </summary>
    Sub PmsAutoBackupProcess(ByVal FileToCopy As String, ByVal Destination As String)
        ' Any error jumps to the label, is logged, and Resume Next continues with the statement
        ' after the one that failed.
        On Error GoTo errcheckfile
        Dim filetocheck As String = ""
        filetocheck = Destination
        If Not Directory.Exists(filetocheck) Then
            Directory.CreateDirectory(filetocheck)
        End If
        If Not FileToCopy.ToUpper.Contains(".ACCDB") Then
            FileToCopy = FileToCopy & ".accdb"
        End If
        Dim pmsname() As String = Split(FileToCopy, "\")
        ' Keeps only the file name, e.g. "pms1.accdb", for matching earlier backups.
        Dim pmsnameorg As String = pmsname(pmsname.Length - 1)

        Dim source As New System.IO.DirectoryInfo(filetocheck)
        ' Matches only files directly in the folder whose names end with "_" and the database
        ' name, e.g. "150318_093000_pms1.accdb".
        Dim files As System.IO.FileInfo() = source.GetFiles("*_" & pmsnameorg)
        Dim oldestFile As System.IO.FileInfo
        If files.Length > 0 Then
            Array.Sort(files, New ClsCompareInfoAscending())
            oldestFile = files(0)
            ' Deletes the first file in ClsCompareInfoAscending order only when the count equals
            ' the limit exactly; e.g. with nooffile 5 and five matches, one is removed.
            If files.Length = nooffile Then
                System.IO.File.Delete(oldestFile.FullName)
            End If
        End If
        WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " " & filetocheck & pmsnameorg & ":File Copy Start.", 1)
        CheckRealTime(FileToCopy, nooffile, filetocheck)
        Application.DoEvents()
        WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " " & filetocheck & pmsnameorg & ":File Copy Success.", 1)
        ' Rebuilding the timer here restarts its countdown, so the next tick is a full interval
        ' after this copy.
        InitTimer()
errcheckfile:
        If Err.Description <> "" Then
            ' Skips the "Resume without error." message, which is what reaching Resume Next with
            ' no error pending produces.
            If Err.Description <> "Resume without error." Then
                WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " Error:PmsAutoBackupProcess:" & Err.Description, 1)
            End If
        End If
        Resume Next
    End Sub
    ''' <summary>
    ''' Copies the database into a subfolder of the backup folder named after it: the base name
    ''' first, then "_01", "_02" and so on, up to RKTotalFileIn slots. When all slots exist it
    ''' deletes one matching subfolder and searches again. It returns True only when
    ''' JK_CheckBeforeBackup reports True, and in that case nothing is copied.
    ''' </summary>
    Function CheckRealTime(ByVal PMSDB As String, ByVal RKTotalFileIn As Integer, ByVal AutoBackupPath As String) As Boolean

        Dim NameOnly As String

        ' GO BACK BY 6 TO GET RID OF .ACCDB

        Dim i As Integer

        Dim Folder As IWshRuntimeLibrary.Folder
        Dim oldestFolder As IWshRuntimeLibrary.Folder

        ' Under Resume Next a failing statement is skipped and Err keeps its description, which
        ' the label at the end logs.
        On Error Resume Next

        If PMSDB = "" Then

            Exit Function

        End If

        Dim retbool

        Dim folderPath As String

        Dim FSO As IWshRuntimeLibrary.FileSystemObject

        Dim TotalDest As Integer
        Dim thisMonthDest As Integer

        CheckRealTime = False

        If LTrim(RTrim(AutoBackupPath)) = "" Then

            ' A blank path falls back to an AutoBackUp folder beside the running program.
            folderPath = My.Application.Info.DirectoryPath & "\AutoBackUp\"

        Else

            folderPath = AutoBackupPath & "\"

        End If

        ' Dir returns the bare file name of an existing file, and the last 6 characters, ".accdb",
        ' are cut; e.g. "D:\Bk\" with "C:\X\pms1.accdb" gives "D:\Bk\pms1".
        NameOnly = Mid(folderPath & Dir(PMSDB), 1, Len(folderPath & Dir(PMSDB)) - 6)

        FSO = New IWshRuntimeLibrary.FileSystemObject

        ' A new backup folder has every slot free, so the copy goes straight to the base-named
        ' subfolder.
        If FSO.FolderExists(folderPath) = False Then

            Call MkDir(folderPath)

            thisMonthDest = 5 ' To get the name only

            ' The outcome of this check decides whether anything is copied: True ends the function
            ' with no copy.
            retbool = JK_ModCopyFileByChunk.JK_CheckBeforeBackup(folderPath, PMSDB, 0)

            If retbool = True Then

                CheckRealTime = True

                Exit Function

            End If

        Else

CreateNewDBDest:

            retbool = JK_ModCopyFileByChunk.JK_CheckBeforeBackup(folderPath, PMSDB, 0)

            If retbool = True Then

                CheckRealTime = True

                Exit Function

            End If

            ' TO GET NUMBER AND CHECK IF ANY CONSEQUENCY NEW FOLDER IS AVAILABLE
            i = 1

            ' Slot count 0 is treated as 1. With 1 the loop below never runs, so each pass deletes
            ' the existing matching folders one at a time and then copies into the base name.
            TotalDest = RKTotalFileIn

            If TotalDest = 0 Then
                TotalDest = 1
            End If

            ' Slots tried are the base name, then "_01" up to one less than the total; e.g. a
            ' total of 5 checks pms1, pms1_01 … pms1_04 and stops at the first missing one.
            Do While i < TotalDest

                thisMonthDest = 0

                ' TO "REMOVE" THE FILE EXTENSION ASIDE FROM .ACCD
                NameOnly = Mid(folderPath & Dir(PMSDB), 1, Len(folderPath & Dir(PMSDB)) - 6)

                If FSO.FolderExists(NameOnly) = False Then

                    thisMonthDest = 5

                    Exit Do

                End If

                ' Format "0#" pads to two digits, so slot 3 is "_03".
                NameOnly = NameOnly & "_" & Format(i, "0#") & ""

                If FSO.FolderExists(NameOnly) = False Then

                    thisMonthDest = 5

                    Exit Do

                End If

                i = i + 1

            Loop

            ' thisMonthDest stays 0 only when every slot folder exists.
            If thisMonthDest = 0 Then

                ' All slots are taken, so this picks one subfolder of the backup folder whose
                ' creation or modification date is earlier, skipping Download and Upload. It looks
                ' only at this database's folders: its name, or its name and "_".
                For Each Folder In FSO.GetFolder(folderPath).SubFolders
                    If UCase(Folder.Type) = UCase("File Folder") And _
                       UCase(Folder.Name) <> UCase("Download") And _
                       UCase(Folder.Name) <> UCase("Upload") And _
                       (UCase(Folder.Name) & "_").StartsWith(UCase(Mid(Dir(PMSDB), 1, Len(Dir(PMSDB)) - 6)) & "_") Then
                        If oldestFolder Is Nothing Then
                            oldestFolder = Folder
                        ElseIf oldestFolder.DateCreated > Folder.DateCreated Or oldestFolder.DateLastModified > Folder.DateLastModified Then
                            oldestFolder = Folder
                        End If
                    End If

                Next Folder

                If oldestFolder Is Nothing Then

                    'No Folders exist

                Else

                    ' delete
                    oldestFolder.Delete(True)
                    ' A folder that cannot be deleted, e.g. with a locked file inside, ends the
                    ' search: its error is logged below and nothing is copied.
                    If FSO.FolderExists(folderPath & oldestFolder.Name) Then GoTo LogCheckRealTimeError
                    oldestFolder = Nothing
                    ' After a deletion the search restarts from the check, so the freed slot is
                    ' found and used.
                    GoTo CreateNewDBDest

                End If

            End If

        End If

        ' NameOnly is the free slot found above, or the base name when the backup folder was just
        ' created.
        Call MkDir(NameOnly)
        ' The copy keeps the original file name inside the slot folder, e.g.
        ' "D:\Bk\pms1_02\pms1.accdb".
        JK_ModCopyFileByChunk.CopyFileByChunk(PMSDB, NameOnly & "\" & Dir(PMSDB), 0)
        Application.DoEvents()
LogCheckRealTimeError:
        If Err.Description <> "" Then
            If Err.Description <> "Resume without error." Then
                WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " Error:CheckRealTime:" & Err.Description, 1)
            End If
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the timer with the current interval: 0 becomes 2 minutes. The old timer is closed
    ''' first so only one keeps raising ticks.
    ''' </summary>
    Sub InitTimer()
        Try
            If runningInterval = 0 Then runningInterval = 120000
        Catch ex As Exception
            WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :InitTimer_RunningInterval:" & ex.ToString, 1)
        End Try
        Try
            t.Close()
        Catch ex As Exception
            WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :InitTimer_TimerClose:" & ex.ToString, 1)
        End Try
        t = New Timers.Timer(runningInterval)
        Try
            RemoveHandler t.Elapsed, AddressOf TimerFired
            ' Removing before adding keeps one handler per timer even if this is reached twice for
            ' the same object.
            AddHandler t.Elapsed, AddressOf TimerFired
            t.Enabled = True
        Catch ex As Exception
            WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " :InitTimer_TimerStart:" & ex.ToString, 1)
        End Try
    End Sub
    ''' <summary>
    ''' Copies every "pms*.accdb" file from the base folder into a "PMSAutoBackup" folder, each
    ''' under a timestamped name, keeping at most nooffile copies per database. It also deletes the
    ''' current log first.
    ''' </summary>
    Sub PmsAutoBackup_230818_1(ByVal Destination As String)
        On Error GoTo errotherfile
        Dim lastChar As String = folderPath.Substring(folderPath.Length - 1, 1)
        If lastChar.Equals("\") Then
            If folderPath.Length >= 2 Then
                ' This strips the trailing backslash from the shared folderPath field;
                ' PmsMainPathConfigure sets it again on the next pass.
                folderPath = folderPath.Substring(0, folderPath.Length - 1)
            End If
        End If
        Dim filelist As String() = Directory.GetFiles(folderPath, "pms*.accdb")
        AutoBackupServiceLogFile = AutoBackupServiceLogPath & "AutoBackupServiceLogFile.txt"
        If File.Exists(AutoBackupServiceLogFile) Then
            File.Delete(AutoBackupServiceLogFile)
        End If
        Dim fileDestination As String = ""
        fileDestination = Destination
        If fileDestination.ToUpper.Contains("\PMSAUTOBACKUP") Then

        Else
            ' The destination is used as given when it already contains the folder name, checked
            ' case-insensitively.
            fileDestination = Destination & "PMSAutoBackup\"
        End If

        If Not Directory.Exists(fileDestination) Then
            Directory.CreateDirectory(fileDestination)
        End If

        If filelist.Length > 0 Then
            For i = 0 To filelist.Length - 1
                Dim pmsname As String = Path.GetFileName(filelist(i))
                Dim source As New System.IO.DirectoryInfo(fileDestination)
                Dim files As System.IO.FileInfo() = source.GetFiles("*_" & pmsname)
                Dim oldestFile As System.IO.FileInfo
                If files.Length > 0 Then
                    Array.Sort(files, New ClsCompareInfoAscending())
                    oldestFile = files(0)
                    If files.Length = nooffile Then
                        System.IO.File.Delete(oldestFile.FullName)
                    End If
                End If
                WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " Source1:" & filelist(i), 1)
                WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " " & fileDestination & pmsname & ":File Copy Start.", 1)
                ' The "ddMMyy_HHmmss_" prefix, e.g. "150318_093000_pms1.accdb", is what the "*_"
                ' pattern above matches when counting earlier copies.
                File.Copy(filelist(i), fileDestination & Format(Now, "ddMMyy_HHmmss") & "_" & pmsname)
                Application.DoEvents()
                WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " " & fileDestination & pmsname & ":File Copy Success.", 1)
            Next
        End If
errotherfile:
        ' Every error jumps here, is logged, and Resume Next continues with the statement after
        ' the one that failed.
        WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " Error:" & Err.Description, 1)
        Resume Next
    End Sub
    ''' <summary>
    ''' Copies the files listed, comma-separated, in Operation\FileListAutoBackup.txt from the base
    ''' folder into a new folder named "P" plus a timestamp.
    ''' </summary>
    Sub PmsAutoBackup_Old() 'FULL Backup
        On Error GoTo errotherfile
        Dim FileListAutoBackupLocation As String = folderPathOperation & "\FileListAutoBackup.txt"
        Dim filelist As String = ""
        filelist = ReadTextFile(FileListAutoBackupLocation)
        AutoBackupServiceLogFile = AutoBackupServiceLogPath & "AutoBackupServiceLogFile.txt"
        If File.Exists(AutoBackupServiceLogFile) Then
            File.Delete(AutoBackupServiceLogFile)
        End If
        If Trim(filelist) <> "" Then
            Dim destinationFolder As String = folderPath & "P" & Format(Now, "ddMMyy_HHmmss") & "\"
            If Not Directory.Exists(destinationFolder) Then
                Directory.CreateDirectory(destinationFolder)
            End If
            ' A list with no comma copies nothing, though the dated folder has already been
            ' created.
            If filelist.Contains(",") Then
                Dim a As String() = Split(filelist, ",")
                For i = 0 To a.Length - 1
                    WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " " & a(i) & ":File Copy Start.", 1)
                    File.Copy(folderPath & a(i), destinationFolder & a(i))
                    Application.DoEvents()
                    WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " " & a(i) & ":File Copy Success.", 1)
                Next
            End If
        End If
errotherfile:
        WriteToTextFile(AutoBackupServiceLogFile, Format(Now, "dd/MM/yyyy hh:mm:ss tt") & " Error:" & Err.Description, 1)
        Resume Next
    End Sub
    ''' <summary>
    ''' Returns "" when the file cannot be opened or read, so callers cannot tell a missing file
    ''' from an empty one.
    ''' </summary>
    Shared Function ReadTextFile(ByVal Filename As String) As String
        Dim b As String = ""
        Try
            Dim sr As New IO.StreamReader(Filename)
            b = sr.ReadToEnd
            sr.Close()
        Catch ex As Exception

        End Try
        Return b
    End Function
    ''' <summary>
    ''' Unlike ReadTextFile and ReturNoOfLine, this lets a read failure propagate to the caller's
    ''' handler.
    ''' </summary>
    Shared Function ReadAllLinesTextFile(ByVal Filename As String) As String()
        Return IO.File.ReadAllLines(Filename)
    End Function
    Shared Function ReturNoOfLine(ByVal Filename As String) As Integer
        Dim numline As Integer = 0
        Try
            numline = IO.File.ReadAllLines(Filename).Length
        Catch ex As Exception
            numline = 0
        End Try
        Return numline
    End Function
    ''' <summary>
    ''' Appends text to the file, creating it if needed. Mode 0 writes it as is; any other mode
    ''' writes a line break first, so entries start on their own line and the file has no trailing
    ''' break. It returns "" on success or the exception text.
    ''' </summary>
    Function WriteToTextFile(ByVal Filename As String, ByVal stringToWrite As String, Optional ByVal changeline As Integer = 1) As String
        Dim stringstatus As String
        Try
            Dim fs As FileStream
            fs = New FileStream(Filename, FileMode.OpenOrCreate, FileAccess.Write)

            Dim sw As StreamWriter
            sw = New StreamWriter(fs)
            ' OpenOrCreate starts at position 0, so seeking to the end is what makes this an
            ' append rather than an overwrite.
            sw.BaseStream.Seek(0, SeekOrigin.End)
            If changeline = 0 Then
                sw.Write(stringToWrite)
            Else
                sw.WriteLine("")
                sw.Write(stringToWrite)
            End If

            sw.Flush()
            fs.Close()
            stringstatus = ""
        Catch ex As Exception
            stringstatus = ex.ToString
        End Try
        Return stringstatus
    End Function
    ''' <summary>
    ''' Builds "SOFTWARE\" plus the key name and optional sub-key under HKEY_LOCAL_MACHINE, follows
    ''' the first subkey at each level, and returns the joined names minus the last segment. E.g.
    ''' nested keys "C:", "App", "pms" give "C:\App\pms", which becomes "C:\App".
    ''' </summary>
    Function JK_ReadPmswPath(Optional ByVal RegKeyname As String = "RegistrySetValueForMyOperator", Optional ByVal info As String = "") As String
        On Error GoTo err_RegKey
        Dim skey As String = ""
        Dim key As Microsoft.Win32.RegistryKey
        Dim retval As String

        If RegKeyname = "" Then
            If info = "" Then
                skey = "SOFTWARE\RegistrySetValueForMyOperator"
            Else
                skey = "SOFTWARE\RegistrySetValueForMyOperator\" & info.Trim
            End If
        Else
            If info = "" Then
                skey = "SOFTWARE\" & RegKeyname
            Else
                skey = "SOFTWARE\" & RegKeyname & "\" & info.Trim
            End If
        End If
        key = Registry.LocalMachine.OpenSubKey(skey, False)
        retval = GetSubkeyjk(key)

        ' When the sub-key path yields nothing, the lookup is retried from the key without it.
        If retval = "" Then
            If RegKeyname = "" Then
                skey = "SOFTWARE\RegistrySetValueForMyOperator"
            Else
                skey = "SOFTWARE\" & RegKeyname
            End If
            key?.Close()
            key = Registry.LocalMachine.OpenSubKey(skey, False)
            retval = GetSubkeyjk(key)
        End If


        JK_ReadPmswPath = retval

        key.Close()

        ' Drops everything from the last backslash, so the deepest key name is not part of the
        ' returned folder.
        JK_ReadPmswPath = JK_ReadPmswPath.Substring(0, JK_ReadPmswPath.LastIndexOf("\"))

        Exit Function
err_RegKey:
        ' Errors show the exception in a message box, and Resume Next carries on with the
        ' following statement.
        MsgBox(Err.GetException)
        Resume Next
    End Function
    ''' <summary>
    ''' Walks down through the first subkey at each level until a key has none. Names are joined
    ''' with "\" into retval, which is passed ByRef so every recursion level adds to the same
    ''' string. A key with no subkeys leaves retval unchanged, Nothing on the first call.
    ''' </summary>
    Function GetSubkeyjk(ByVal key As Microsoft.Win32.RegistryKey, Optional ByRef retval As String = Nothing) As String
        Dim regKeys() As String

        'Get the names of all the subkeys for the current key
        regKeys = key.GetSubKeyNames

        If regKeys.Length > 0 Then

            'put the subkey at index 0 into the array
            If retval Is Nothing Then
                retval = regKeys(0)
            Else
                retval = retval & "\" & regKeys(0)
            End If

            'Obtain the key for the current subkey
            Dim SubKeyName As String
            Dim childKey As Microsoft.Win32.RegistryKey
            SubKeyName = regKeys(0)
            childKey = key.OpenSubKey(SubKeyName)

            'Recurse though the function now we have a new key
            GetSubkeyjk(childKey, retval)
            ' Each child key is closed after its own subtree is read; the starting key is left for
            ' the caller to close.
            childKey.Close()

        Else

            'If there is no more subkeys then exit the function
        End If
        GetSubkeyjk = retval
    End Function
End Class
