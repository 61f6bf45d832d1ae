Imports System.IO
Imports System.Reflection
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
