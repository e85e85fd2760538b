Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs each tray program's Form1 in this process and checks its menu, status text, icon and error
''' reporting against a service started with MonoService. All trays share one UI thread and one
''' services folder. The last two tests instead run the real exe under mono, read window geometry
''' and drive the pointer with Xdotool.
''' </summary>
Public Class TrayTests

    ''' <summary>What differs between the two tray programs.</summary>
    Public Class TrayProgram
        ''' <summary>
        ''' Created by Activator.CreateInstance in Tray.New, so the type needs a public
        ''' parameterless constructor.
        ''' </summary>
        Public FormType As Type
        ''' <summary>
        ''' Name of the program file in OutputFolder; the two process tests run it under mono.
        ''' </summary>
        Public Exe As String
        ''' <summary>
        ''' Name of the registration file Install writes in coServices; the lock file has the same
        ''' name plus ".lock".
        ''' </summary>
        Public ServiceName As String
        ''' <summary>
        ''' Joined with OutputFolder both for the registration and for the MonoService that the
        ''' tests start themselves.
        ''' </summary>
        Public ServiceExe As String
        ''' <summary>
        ''' Prefix of the tray text while the service runs; the tests expect one to six dots after
        ''' it, then one dot again.
        ''' </summary>
        Public Running As String
        ''' <summary>
        ''' Exact tray text while no service runs.
        ''' </summary>
        Public Stopped As String
        ''' <summary>
        ''' Word that goes into the expected log messages and into the event source name
        ''' "&lt;Label&gt; Service FE".
        ''' </summary>
        Public Label As String
    End Class

    ' One services folder for the whole class: a form's timer that is still ticking always finds its service.
    Private Shared ReadOnly coServices As String = NewFolder()

    ' Mono's WinForms marshals every synchronization context to the first UI thread, so all trays share one.
    Private Shared ReadOnly coUIContext As SynchronizationContext = StartUIThread()

    ''' <summary>
    ''' Creating a Control on a fresh STA thread installs a WinForms synchronization context there.
    ''' The context is captured before Application.Run starts the message loop that then serves
    ''' every Send and Post below. As a background thread, it does not keep the test process alive,
    ''' although its loop never ends.
    ''' </summary>
    Private Shared Function StartUIThread() As SynchronizationContext
        Dim loContext As SynchronizationContext = Nothing
        Dim loThread As New Thread(Sub()
                                       Using loControl As New Control()
                                           loContext = SynchronizationContext.Current
                                       End Using
                                       Application.Run()
                                   End Sub)
        loThread.SetApartmentState(ApartmentState.STA)
        loThread.IsBackground = True
        loThread.Start()
        ' loContext is assigned on the new thread and read here through the lambda, so this
        ' returns only once the capture has happened.
        WaitFor(Function() loContext IsNot Nothing, 30)
        Return loContext
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It kills any
    ''' service process that still holds a lock file in the shared folder, then waits until that
    ''' lock reports nothing running.
    ''' </summary>
    Public Sub New()
        EventLogFolder()
        ' Set for the whole process, so child processes started afterwards inherit it as well.
        Environment.SetEnvironmentVariable("SERVICE_MANAGER_DIR", coServices)
        For Each lsLock As String In Directory.GetFiles(coServices, "*.lock")
            ' As its uses show, Running gives the process behind a lock file, or Nothing when none
            ' is running.
            If MonoService.Running(lsLock) IsNot Nothing Then MonoService.Running(lsLock).Kill()
            WaitFor(Function() MonoService.Running(lsLock) Is Nothing, 10)
        Next
    End Sub

    ''' <summary>
    ''' Any name other than ResponseServiceFE yields the sender's settings.
    ''' </summary>
    Private Shared Function Program(ByVal psName As String) As TrayProgram
        If psName = "ResponseServiceFE" Then
            Return New TrayProgram With {.FormType = GetType(ResponseServiceFE.Form1), .Exe = "ResponseServiceFE.exe", .ServiceName = "FACConsoleResponseService",
                .ServiceExe = "ResponseService.exe", .Running = "Processing Responses", .Stopped = "Processing Stopped (Response Service)", .Label = "Response"}
        End If
        Return New TrayProgram With {.FormType = GetType(SenderServiceFE.Form1), .Exe = "SenderServiceFE.exe", .ServiceName = "FACConsoleSenderService",
            .ServiceExe = "SenderService.exe", .Running = "Processing Cases", .Stopped = "Processing Stopped (Sender Service)", .Label = "Sender"}
    End Function

    ''' <summary>Installs the program's service in the service-manager stand-in; returns its lock file.</summary>
    Private Function Install(ByVal poProgram As TrayProgram, Optional ByVal psExe As String = Nothing) As String
        ' The registration file holds the path of the service exe. psExe overrides the built exe,
        ' as the failure test does with a path that does not exist and with an exe that is not a
        ' service.
        File.WriteAllText(Path.Combine(coServices, poProgram.ServiceName), If(psExe, Path.Combine(OutputFolder, poProgram.ServiceExe)))
        ' Only the path is built here; no lock file is created.
        Return Path.Combine(coServices, poProgram.ServiceName & ".lock")
    End Function

    ''' <summary>Form1 built and run on a thread of its own, as Form1.Main builds and runs it.</summary>
    Private Class Tray
        Implements IDisposable

        ''' <summary>
        ''' Created on the shared UI thread. Click, DoubleClick and Dispose marshal to that thread,
        ''' while Member, Icon and Menu read from whichever thread calls them.
        ''' </summary>
        Public Form As Form

        Public Sub New(ByVal poProgram As TrayProgram)
            ' Send blocks until the constructor has run, so Form is set when New returns. The form
            ' is created but never shown or run.
            coUIContext.Send(Sub(state) Form = CType(Activator.CreateInstance(poProgram.FormType), Form), Nothing)
        End Sub

        ''' <summary>
        ''' Looks first for a private instance property, then for a field. If neither exists,
        ''' GetField returns Nothing and the GetValue call throws.
        ''' </summary>
        Public Function Member(ByVal psName As String) As Object
            Dim liFlags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
            Dim loProperty As PropertyInfo = Form.GetType().GetProperty(psName, liFlags)
            If loProperty IsNot Nothing Then Return loProperty.GetValue(Form)
            Return Form.GetType().GetField(psName, liFlags).GetValue(Form)
        End Function

        Public Function Icon() As NotifyIcon
            Return CType(Member("NotifyIcon"), NotifyIcon)
        End Function

        ''' <summary>Whether Start and Stop are enabled, as "True False".</summary>
        Public Function Menu() As String
            ' Items 0 and 1 are Start and Stop, the order the first test asserts. With no service
            ' the result is "True False"; while one runs it is "False True".
            Return Icon().ContextMenu.MenuItems(0).Enabled & " " & Icon().ContextMenu.MenuItems(1).Enabled
        End Function

        Public Sub Click(ByVal piItem As Integer)
            ' Post returns at once, so a handler that opens a modal message box does not block the
            ' test; callers wait on the effect instead.
            coUIContext.Post(Sub(state) Icon().ContextMenu.MenuItems(piItem).PerformClick(), Nothing)
        End Sub

        Public Sub DoubleClick()
            ' Invokes the form's private handler with the icon as sender, since a NotifyIcon has
            ' no public way to raise DoubleClick.
            coUIContext.Post(Sub(state) Form.GetType().GetMethod("NotifyIcon_DoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, {Icon(), EventArgs.Empty}), Nothing)
        End Sub

        ''' <summary>Closes the message boxes that are open; returns how many there were.</summary>
        Public Function CloseMessageBoxes() As Integer
            ' Written inside the delegate. Send runs it to completion first, so the value is final
            ' when returned.
            Dim liCount As Integer
            coUIContext.Send(Sub(state)
                               ' ToList copies the collection, because closing a form removes it
                               ' from Application.OpenForms during the loop. Every open form is
                               ' counted.
                               For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   loForm.Close()
                                   liCount += 1
                               Next
                           End Sub, Nothing)
            Return liCount
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Hides the icon and stops Timer1 so the form stops polling its service after the
            ' test. The form itself is neither closed nor disposed.
            coUIContext.Send(Sub(state)
                               Icon().Visible = False
                               CType(Member("Timer1"), Timers.Timer).Enabled = False
                           End Sub, Nothing)
        End Sub

    End Class

    ''' <summary>
    ''' A tray built with no service has Start enabled and Stop disabled. A second tray built while
    ''' the service runs shows the reverse, so the menu is set from the service's state at start-up.
    ''' </summary>
    <Theory, InlineData("ResponseServiceFE"), InlineData("SenderServiceFE")>
    Public Sub StartFindsTheServiceAndSetsTheMenuByItsState(ByVal psProgram As String)
        Dim loProgram As TrayProgram = Program(psProgram)
        Dim lsLock As String = Install(loProgram)
        Using loTray As New Tray(loProgram)
            Assert.Equal({"Start", "Stop", "-", "Exit"}, loTray.Icon().ContextMenu.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text))
            Assert.True(loTray.Icon().Visible)
            Assert.Equal("True False", loTray.Menu())
        End Using
        Using loService As New MonoService(Path.Combine(OutputFolder, loProgram.ServiceExe), lsLock)
            Assert.True(WaitFor(Function() loService.Running() IsNot Nothing, 10))
            Using loTray As New Tray(loProgram)
                Assert.Equal("False True", loTray.Menu())
            End Using
            ' Killed before the using ends, so the next test starts with no service running.
            loService.Kill()
        End Using
    End Sub

    <Theory, InlineData("ResponseServiceFE"), InlineData("SenderServiceFE")>
    Public Sub StatusStepsWhileTheServiceRunsAndShowsStoppedOtherwise(ByVal psProgram As String)
        Dim loProgram As TrayProgram = Program(psProgram)
        Dim lsLock As String = Install(loProgram)
        Using loTray As New Tray(loProgram)
            ' True because this runs on the test thread. So the timer's SynchronizingObject is a
            ' control on the UI thread, and its ticks run there.
            Assert.True(CType(loTray.Member("Timer1"), Timers.Timer).SynchronizingObject.InvokeRequired)
            Assert.True(WaitFor(Function() loTray.Icon().Text = loProgram.Stopped, 5))
            Assert.Same(loTray.Member("SendingOffIcon"), loTray.Icon().Icon)
            Using loService As New MonoService(Path.Combine(OutputFolder, loProgram.ServiceExe), lsLock)
                ' Traced dot count: one dot, then two within 3 seconds, then six within 6, then
                ' one again within 3. Each step adds a dot, and the count wraps after six.
                Assert.True(WaitFor(Function() loTray.Icon().Text = loProgram.Running & ".", 10))
                Assert.True(WaitFor(Function() loTray.Icon().Text = loProgram.Running & "..", 3))
                ' Two dots go with the Sending2Icon image.
                Assert.Same(loTray.Member("Sending2Icon"), loTray.Icon().Icon)
                Assert.True(WaitFor(Function() loTray.Icon().Text = loProgram.Running & "......", 6))
                Assert.True(WaitFor(Function() loTray.Icon().Text = loProgram.Running & ".", 3))
                loService.Kill()
            End Using
        End Using
    End Sub

    <Theory, InlineData("ResponseServiceFE"), InlineData("SenderServiceFE")>
    Public Sub StartsTheServiceFromTheMenuOrByDoubleClick(ByVal psProgram As String)
        Dim loProgram As TrayProgram = Program(psProgram)
        Dim lsLock As String = Install(loProgram)
        Using loTray As New Tray(loProgram)
            loTray.Click(0)
            ' Waits for both the service process and the menu flip to "False True".
            Assert.True(WaitFor(Function() MonoService.Running(lsLock) IsNot Nothing And loTray.Menu() = "False True", 30))
            ' Killed from outside the form, so the tray must notice by polling and fall back to
            ' the stopped text before the double click.
            MonoService.Running(lsLock).Kill()
            Assert.True(WaitFor(Function() loTray.Icon().Text = loProgram.Stopped, 10))
            loTray.DoubleClick()
            Assert.True(WaitFor(Function() MonoService.Running(lsLock) IsNot Nothing, 30))
            MonoService.Running(lsLock).Kill()
        End Using
    End Sub

    <Theory, InlineData("ResponseServiceFE"), InlineData("SenderServiceFE")>
    Public Sub StopsTheServiceFromTheMenuOrByDoubleClick(ByVal psProgram As String)
        Dim loProgram As TrayProgram = Program(psProgram)
        Dim lsLock As String = Install(loProgram)
        Using loTray As New Tray(loProgram)
            ' First pass stops with the Stop item, second by double click. Each pass starts its
            ' own service.
            For Each lbDoubleClick As Boolean In {False, True}
                Using loService As New MonoService(Path.Combine(OutputFolder, loProgram.ServiceExe), lsLock)
                    ' Waiting for the running text first makes sure the form knows the service
                    ' runs, so the click means stop.
                    Assert.True(WaitFor(Function() loTray.Icon().Text.StartsWith(loProgram.Running), 10))
                    If lbDoubleClick Then loTray.DoubleClick() Else loTray.Click(1)
                    ' The sender's OnStop waits up to a minute for a loop that has not begun yet.
                    Assert.True(WaitFor(Function() loService.Running() Is Nothing And loTray.Menu() = "True False", 75))
                End Using
            Next
        End Using
    End Sub

    <Theory, InlineData("ResponseServiceFE"), InlineData("SenderServiceFE")>
    Public Sub FailuresToStartOrStopAreLoggedAndShown(ByVal psProgram As String)
        Dim loProgram As TrayProgram = Program(psProgram)
        ' The registration points to a path that does not exist, so the first start and the stop
        ' fail.
        Install(loProgram, "/nowhere/" & loProgram.ServiceExe)
        Using loTray As New Tray(loProgram)
            ' A missing exe fails at once; an exe that mono-service cannot run as a service never
            ' reports Running, and the wait for it gives up after 30 seconds.
            For Each lsAction As String In {"start", "stop", "start up"}
                ' The third pass registers an exe that exists but is not a service.
                If lsAction = "start up" Then Install(loProgram, Path.Combine(OutputFolder, "Extranet.exe"))
                ' Split keeps only the first word, so "start up" expects the same start-failure
                ' message as "start".
                Dim lsMessage As String = "Unable to " & lsAction.Split(" "c)(0) & " FAC Console " & loProgram.Label & " Service."
                ' Counting existing matches first means only a new entry from this pass satisfies
                ' the wait below.
                Dim liLogged As Integer = EventLogEntries().Count(Function(e) e.Contains(lsMessage))
                ' The stop pass clicks item 1 (Stop); the others click item 0 (Start).
                loTray.Click(If(lsAction = "stop", 1, 0))
                Assert.True(WaitFor(Function() EventLogEntries().Count(Function(e) e.Contains("Source: " & loProgram.Label & " Service FE") And
                    e.Contains(lsMessage)) > liLogged, 45))
                ' Each failure must show exactly one message box. Closing it leaves none open for
                ' the next pass.
                Assert.True(WaitFor(Function() loTray.CloseMessageBoxes() = 1, 5))
            Next
        End Using
    End Sub

    <Theory, InlineData("ResponseServiceFE"), InlineData("SenderServiceFE")>
    Public Sub ExitFromTheTrayMenuEndsTheProgram(ByVal psProgram As String)
        Dim loProgram As TrayProgram = Program(psProgram)
        Install(loProgram)
        ' Runs the real program under mono, so Exit ends a process rather than a form in this test
        ' run.
        Dim loChild As Process = StartProcess("mono", """" & Path.Combine(OutputFolder, loProgram.Exe) & """")
        Try
            Dim loPanel As Dictionary(Of String, Integer) = Nothing
            Assert.True(WaitFor(Function()
                                    loPanel = WindowGeometry("^panel$")
                                    ' A panel window narrower than 20 is not taken as ready.
                                    Return loPanel IsNot Nothing AndAlso loPanel("WIDTH") >= 20
                                End Function, 20))
            ' Right-clicks the centre of the panel. For example, X 0 and WIDTH 40 puts the pointer
            ' at x 20.
            Xdotool("mousemove " & loPanel("X") + loPanel("WIDTH") \ 2 & " " & loPanel("Y") + loPanel("HEIGHT") \ 2 & " click 3")
            Dim loMenu As Dictionary(Of String, Integer) = Nothing
            Assert.True(WaitFor(Function()
                                    loMenu = WindowGeometry("^Menu PopUp$")
                                    Return loMenu IsNot Nothing
                                End Function, 10))
            ' Exit is the last of Start, Stop, - and Exit.
            Xdotool("mousemove " & loMenu("X") + 20 & " " & loMenu("Y") + loMenu("HEIGHT") - 10 & " click 1")
            ' Waits 10000 milliseconds for the program to end after Exit.
            Assert.True(loChild.WaitForExit(10000))
        Finally
            ' In Finally, so a failed assertion does not leave the child running.
            If Not loChild.HasExited Then loChild.Kill()
        End Try
    End Sub

    <Theory, InlineData("ResponseServiceFE"), InlineData("SenderServiceFE")>
    Public Sub WithoutItsServiceTheProgramSaysSoAndEnds(ByVal psProgram As String)
        Dim loProgram As TrayProgram = Program(psProgram)
        ' Expected text of the log entry and message box when the program finds no registered
        ' service.
        Dim lsMessage As String = "Unable to locate FAC Console " & loProgram.Label & " Service."
        Dim liLogged As Integer = EventLogEntries().Count(Function(e) e.Contains(lsMessage))
        Dim loChild As Process = StartProcess("mono", """" & Path.Combine(OutputFolder, loProgram.Exe) & """", NewFolder())
        Try
            Assert.True(WaitFor(Function() EventLogEntries().Count(Function(e) e.Contains(lsMessage)) > liLogged, 20))
            ' Waits for a window named OK, the message box's button, before pressing a key.
            Assert.True(WaitFor(Function() WindowGeometry("^OK$") IsNot Nothing, 10))
            ' The message box stands in the middle of the screen; keys go to the window under the pointer.
            Dim lsScreen() As String = Xdotool("getdisplaygeometry").Split(" "c)
            ' With a 1920 by 1080 display, the pointer goes to 960 540, over the centred box, so
            ' Return goes to it.
            Xdotool("mousemove " & CInt(lsScreen(0)) \ 2 & " " & CInt(lsScreen(1)) \ 2 & " key Return")
            ' Dismissing the message box must end the program within 10000 milliseconds.
            Assert.True(loChild.WaitForExit(10000))
        Finally
            If Not loChild.HasExited Then loChild.Kill()
        End Try
    End Sub

End Class
