' Stand-in for the Windows service manager, which Mono's ServiceController cannot reach on Linux.
' A service is installed as a file named after it in one folder (SERVICE_MANAGER_DIR, by default
' "services" under the temp folder) that holds the path of its exe. Start runs the exe under
' mono-service with a lock file in that folder; the service runs while the lock file names a live
' process; Stop sends that process SIGTERM, on which mono-service calls OnStop; WaitForStatus
' polls the status until the timeout, then throws.
Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController

        Private ReadOnly csServiceName As String

        Public Sub New(ByVal psServiceName As String)
            csServiceName = psServiceName
        End Sub

        Public ReadOnly Property ServiceName As String
            Get
                Return csServiceName
            End Get
        End Property

        Public Shared Function GetServices() As ServiceController()
            If Not Directory.Exists(Folder()) Then Return New ServiceController() {}
            Dim loServices As New List(Of ServiceController)
            For Each lsFile As String In Directory.GetFiles(Folder())
                If Path.GetExtension(lsFile) <> ".lock" Then loServices.Add(New ServiceController(Path.GetFileName(lsFile)))
            Next
            Return loServices.ToArray()
        End Function

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                If ProcessID() = 0 Then Return ServiceControllerStatus.Stopped
                Return ServiceControllerStatus.Running
            End Get
        End Property

        Public Sub Start()
            Dim lsExe As String = File.ReadAllText(Path.Combine(Folder(), csServiceName)).Trim()
            If Not File.Exists(lsExe) Then
                Throw New InvalidOperationException("Cannot start service " & csServiceName & ": " & lsExe & " not found.")
            End If
            ' A lock file left by a service that ended without stopping keeps mono-service from starting.
            If ProcessID() = 0 Then File.Delete(LockFile())
            Dim loInfo As New ProcessStartInfo("mono-service", "-l:""" & LockFile() & """ -d:""" & Path.GetDirectoryName(lsExe) & """ """ & lsExe & """")
            loInfo.UseShellExecute = False
            Using loProcess As Process = Process.Start(loInfo)
                loProcess.WaitForExit()
                If loProcess.ExitCode <> 0 Then Throw New InvalidOperationException("Cannot start service " & csServiceName & ".")
            End Using
            ' mono-service writes the lock file before it loads the exe, and one that it cannot run as
            ' a service ends within moments: until then the start is pending, not Running.
            Threading.Thread.Sleep(2000)
        End Sub

        Public Sub [Stop]()
            Dim liProcessID As Integer = ProcessID()
            If liProcessID = 0 Then Throw New InvalidOperationException("Service " & csServiceName & " is not running.")
            Process.Start("kill", "-TERM " & liProcessID).WaitForExit()
        End Sub

        Public Sub WaitForStatus(ByVal peDesiredStatus As ServiceControllerStatus, ByVal pdTimeout As TimeSpan)
            Dim ldUntil As Date = Now.Add(pdTimeout)
            Do Until Status = peDesiredStatus
                If Now > ldUntil Then Throw New TimeoutException("Service " & csServiceName & " did not reach " & peDesiredStatus.ToString() & ".")
                Threading.Thread.Sleep(250)
            Loop
        End Sub

        Private Shared Function Folder() As String
            Dim lsFolder As String = Environment.GetEnvironmentVariable("SERVICE_MANAGER_DIR")
            If String.IsNullOrEmpty(lsFolder) Then lsFolder = Path.Combine(Path.GetTempPath(), "services")
            Return lsFolder
        End Function

        Private Function LockFile() As String
            Return Path.Combine(Folder(), csServiceName & ".lock")
        End Function

        ' The process that the lock file names, or 0 when there is none or it has ended.
        Private Function ProcessID() As Integer
            Dim liProcessID As Integer
            If Not File.Exists(LockFile()) Then Return 0
            If Not Integer.TryParse(File.ReadAllText(LockFile()).Trim(), liProcessID) Then Return 0
            Try
                If Process.GetProcessById(liProcessID).HasExited Then Return 0
            Catch ex As ArgumentException
                Return 0
            End Try
            Return liProcessID
        End Function

    End Class

End Namespace
