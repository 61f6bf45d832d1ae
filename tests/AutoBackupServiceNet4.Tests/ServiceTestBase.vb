Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Xunit

' The tests share the install folder, its settings file and the log, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new service for each test, driven as mono-service and the timer drive it, with a scratch
''' folder for databases and backups. The registry is a folder of this test run's own.
''' </summary>
Public MustInherit Class ServiceTestBase
    Implements IDisposable

    Protected Shared ReadOnly Install As String = AppDomain.CurrentDomain.BaseDirectory
    Protected Shared ReadOnly SettingsFile As String = Path.Combine(Install, "AutoBackupServiceLocation.txt")
    Protected Shared ReadOnly LogFolder As String = Path.Combine(Install, "Operation", "AutoBackupServiceLog")
    Protected ReadOnly Service As New AutoBackupService
    Protected ReadOnly Scratch As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
    End Sub

    Sub New()
        Directory.CreateDirectory(Scratch)
        File.Delete(SettingsFile)
        If Directory.Exists(LogFolder) Then Directory.Delete(LogFolder, True)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Timer.Close()
        Directory.Delete(Scratch, True)
    End Sub

    Protected ReadOnly Property Timer As Timers.Timer
        Get
            Return CType(GetType(AutoBackupService).GetField("t", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Service), Timers.Timer)
        End Get
    End Property

    Protected Sub CallHidden(ByVal name As String, ParamArray args() As Object)
        GetType(AutoBackupService).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Service, args)
    End Sub

    ''' <summary>One settings pass, as TimerFired makes it.</summary>
    Protected Sub Pass()
        Service.PmsMainPathConfigure()
        Service.PmsAutoBackupConfigure()
    End Sub

    ''' <summary>Runs a tool of the machine, such as mkfifo or chattr, and waits for it.</summary>
    Protected Shared Sub RunTool(ByVal tool As String, ByVal arguments As String)
        Process.Start(tool, arguments).WaitForExit()
    End Sub

    ''' <summary>
    ''' Writes a named pipe made in place of a database once a copy of it has made the folder
    ''' slot; False when no copy got that far. Until then the copy waits, as a large one does.
    ''' </summary>
    Protected Shared Function Release(ByVal pipe As String, ByVal slot As String, ByVal content As String) As Boolean
        If Not SpinWait.SpinUntil(Function() Directory.Exists(slot), 10000) Then Return False
        File.WriteAllText(pipe, content)
        Return True
    End Function

    ''' <summary>A settings line: interval 60 minutes, so no tick comes during the tests.</summary>
    Protected Shared Function Line(ByVal database As String, ByVal copies As Integer, ByVal backup As String, Optional ByVal allowed As String = "TRUE") As String
        Return "pmsw|PMS|60|PMS|" & copies & "|PMS|" & Win(database) & "|PMS|" & Win(backup) & "|PMS|" & allowed
    End Function

    ''' <summary>The Windows-style path from the root that a settings file holds.</summary>
    Protected Shared Function Win(ByVal unixPath As String) As String
        Return unixPath.Replace("/", "\")
    End Function

    Protected Shared Function Log() As String
        Dim logFile As String = Path.Combine(LogFolder, "AutoBackupServiceLogFile.txt")
        Return If(File.Exists(logFile), File.ReadAllText(logFile), "")
    End Function
End Class
