Imports System.Net
Imports System.Net.Sockets

''' <summary>Starts and ends the programs that the tests run beside them: the extranet stand-in and services under mono-service.</summary>
Public Module TestProcesses

    Public Function FreePort() As Integer
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim liPort As Integer = CType(loListener.LocalEndpoint, IPEndPoint).Port
        loListener.Stop()
        Return liPort
    End Function

    Public Function NewFolder() As String
        Dim lsFolder As String = Path.Combine(Path.GetTempPath(), "backend-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lsFolder)
        Return lsFolder
    End Function

    ''' <summary>The event log folder that MONO_EVENTLOG_TYPE names for this run.</summary>
    Public Function EventLogFolder() As String
        Dim lsType As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
        If lsType Is Nothing OrElse Not lsType.StartsWith("local:") Then
            lsType = "local:" & Path.Combine(Path.GetTempPath(), "backend-tests", "eventlog")
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", lsType)
        End If
        Return lsType.Substring("local:".Length)
    End Function

    ''' <summary>The event log's entries, one text each (Mono writes a file an entry).</summary>
    Public Function EventLogEntries() As String()
        If Not Directory.Exists(EventLogFolder()) Then Return New String() {}
        Return Directory.GetFiles(EventLogFolder(), "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>Runs the action with the thread's culture set to the one named.</summary>
    Public Sub InCulture(ByVal psCulture As String, ByVal poAction As Action)
        Dim loCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(psCulture)
            poAction()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = loCulture
        End Try
    End Sub

    Public Function WaitFor(ByVal poCondition As Func(Of Boolean), ByVal piSeconds As Integer) As Boolean
        Dim ldUntil As Date = Now.AddSeconds(piSeconds)
        Do Until poCondition()
            If Now > ldUntil Then Return False
            Threading.Thread.Sleep(250)
        Loop
        Return True
    End Function

    Public Function Xdotool(ByVal psArguments As String) As String
        Using loProcess As Process = StartProcess("xdotool", psArguments)
            Dim lsOutput As String = loProcess.StandardOutput.ReadToEnd()
            loProcess.WaitForExit()
            Return lsOutput
        End Using
    End Function

    ''' <summary>X, Y, WIDTH and HEIGHT of the first visible window whose name matches, or Nothing.</summary>
    Public Function WindowGeometry(ByVal psName As String) As Dictionary(Of String, Integer)
        Dim lsLines() As String = Xdotool("search --onlyvisible --name """ & psName & """ getwindowgeometry --shell").Split(ControlChars.Lf)
        If lsLines.Length < 5 Then Return Nothing
        Return lsLines.Take(5).Skip(1).ToDictionary(Function(l) l.Split("="c)(0), Function(l) CInt(l.Split("="c)(1)))
    End Function

    Public Function StartProcess(ByVal psFile As String, ByVal psArguments As String, Optional ByVal psServices As String = Nothing) As Process
        Dim loInfo As New ProcessStartInfo(psFile, psArguments)
        loInfo.UseShellExecute = False
        loInfo.RedirectStandardOutput = True
        loInfo.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & EventLogFolder()
        If psServices IsNot Nothing Then loInfo.EnvironmentVariables("SERVICE_MANAGER_DIR") = psServices
        Return Process.Start(loInfo)
    End Function

    ''' <summary>The extranet stand-in on a free loopback port, accepting user "fac" with password "secret".</summary>
    Public Class Extranet
        Implements IDisposable

        Public ReadOnly Folder As String = NewFolder()
        Public ReadOnly Address As String = "http://127.0.0.1:" & FreePort() & "/"
        Private ReadOnly coProcess As Process

        Public Sub New()
            coProcess = StartProcess("mono", """" & Path.Combine(OutputFolder, "Extranet.exe") & """ " & Address & " fac secret """ & Folder & """")
            coProcess.StandardOutput.ReadLine()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not coProcess.HasExited Then coProcess.Kill()
            coProcess.WaitForExit()
        End Sub

    End Class

    ''' <summary>A service exe run by mono-service, as the service-manager stand-in runs it.</summary>
    Public Class MonoService
        Implements IDisposable

        Public ReadOnly LockFile As String
        Public ReadOnly Launcher As Process

        Public Sub New(ByVal psExe As String, Optional ByVal psLockFile As String = Nothing)
            LockFile = If(psLockFile, Path.Combine(NewFolder(), "service.lock"))
            ' A lock file left by a killed service keeps mono-service from starting.
            If Running() Is Nothing Then File.Delete(LockFile)
            Launcher = StartProcess("mono-service", "-l:""" & LockFile & """ -d:""" & Path.GetDirectoryName(psExe) & """ """ & psExe & """")
            Launcher.WaitForExit()
        End Sub

        Public Function Running() As Process
            Return Running(LockFile)
        End Function

        ''' <summary>The service's process, once its lock file names one that is alive.</summary>
        Public Shared Function Running(ByVal psLockFile As String) As Process
            Dim liID As Integer
            If Not File.Exists(psLockFile) OrElse Not Integer.TryParse(File.ReadAllText(psLockFile).Trim(), liID) Then Return Nothing
            Try
                Dim loProcess As Process = Process.GetProcessById(liID)
                If loProcess.HasExited Then Return Nothing
                Return loProcess
            Catch ex As ArgumentException
                Return Nothing
            End Try
        End Function

        Public Sub [Stop]()
            Dim loProcess As Process = Running()
            If loProcess IsNot Nothing Then Process.Start("kill", "-TERM " & loProcess.Id).WaitForExit()
        End Sub

        ''' <summary>Ends the service at once, without OnStop.</summary>
        Public Sub Kill()
            Dim loProcess As Process = Running()
            If loProcess IsNot Nothing Then loProcess.Kill()
            WaitFor(Function() Running() Is Nothing, 10)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
            WaitFor(Function() Running() Is Nothing, 70)
        End Sub

    End Class

End Module
