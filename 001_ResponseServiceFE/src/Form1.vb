' Runs a hidden form whose only visible part is a tray icon for the Windows service named
' FACCONSOLERESPONSESERVICE, with a menu to start, stop or exit. The constructor builds the icon
' and menu and finds the service; after that, every timer tick scans the service list again,
' updates the menu and animates the icon while the service runs. The shared ResponseService field
' holds the controller from the latest scan, and the start, stop and double-click handlers act on
' it. If the service cannot be found at startup or on any tick, the program logs the error, tells
' the user and ends.
Imports System.ServiceProcess

Partial Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.Hide()
        ' Forces the window handle to exist even though the form is never shown.
        Me.CreateHandle()
        InitializeNotifyIcon()
    End Sub

    ''' <summary>
    ''' Each icon is loaded from an embedded resource when the form is built. The name must match
    ''' the manifest resource name exactly, or no stream is returned and building the form fails.
    ''' </summary>
    Private Sending1Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("ResponseServiceFE.Sending1.ico"))
    Private Sending2Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("ResponseServiceFE.Sending2.ico"))
    Private Sending3Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("ResponseServiceFE.Sending3.ico"))
    Private Sending4Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("ResponseServiceFE.Sending4.ico"))
    Private Sending5Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("ResponseServiceFE.Sending5.ico"))
    Private Sending6Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("ResponseServiceFE.Sending6.ico"))
    ''' <summary>
    ''' Shown only while the service is not running.
    ''' </summary>
    Private SendingOffIcon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("ResponseServiceFE.SendingOff.ico"))

    ''' <summary>
    ''' Four entries: 0 is Start, 1 is Stop, 2 is the separator and 3 is Exit. Indexes 0 and 1 are
    ''' toggled by number throughout the class, so the order must not change.
    ''' </summary>
    Private MenuItems(3) As MenuItem
    ''' <summary>
    ''' Used as the loop variable of the service scans, so after a match it holds that service's
    ''' controller until the next scan.
    ''' </summary>
    Private ResponseService As ServiceProcess.ServiceController


    <STAThread()> _
    Public Shared Sub Main()
        Dim oForm1 As New Form1
        ' No main form is passed, so the message loop keeps running while the form stays hidden;
        ' only EndProgram stops it.
        System.Windows.Forms.Application.Run()
    End Sub


    Private Sub InitializeNotifyIcon()

        Dim oServices() As ServiceController
        Dim oContextMenu As ContextMenu
        Dim blnFoundResponseService As Boolean = False

        Try

            NotifyIcon = New System.Windows.Forms.NotifyIcon

            ' Starts on the last animation frame; the first tick replaces it based on the service
            ' status.
            NotifyIcon.Icon = Sending6Icon
            NotifyIcon.Text = "FAC Console Response Service"

            MenuItems(0) = New MenuItem("Start", New System.EventHandler(AddressOf Me.StartService))
            MenuItems(1) = New MenuItem("Stop", New System.EventHandler(AddressOf Me.StopService))
            MenuItems(2) = New MenuItem("-")
            MenuItems(3) = New MenuItem("Exit", New System.EventHandler(AddressOf Me.ExitProgram))

            oContextMenu = New ContextMenu(MenuItems)

            NotifyIcon.ContextMenu = oContextMenu

            blnFoundResponseService = False
            oServices = ServiceProcess.ServiceController.GetServices()

            For Each ResponseService In oServices

                ' The name is trimmed and upper-cased before the comparison, so case differences
                ' in the registered name still match.
                If ResponseService.ServiceName.Trim.ToUpper = "FACCONSOLERESPONSESERVICE" Then

                    ' Compares the status enum's name. Only Running counts as running, so a Start
                    ' Pending or Stop Pending service enables Start.
                    If ResponseService.Status.ToString.Trim.ToUpper = "RUNNING" Then
                        NotifyIcon.ContextMenu.MenuItems(0).Enabled = False
                        NotifyIcon.ContextMenu.MenuItems(1).Enabled = True
                    Else
                        NotifyIcon.ContextMenu.MenuItems(0).Enabled = True
                        NotifyIcon.ContextMenu.MenuItems(1).Enabled = False
                    End If

                    blnFoundResponseService = True

                    Exit For

                End If

            Next

            If Not blnFoundResponseService Then
                Me.WriteToEventLog("Unable to locate FAC Console Response Service.", EventLogEntryType.Error)
                MessageBox.Show("Unable to locate FAC Console Response Service.  Exiting program.")
                ' Startup stops here when the service is missing, before the icon is shown or the
                ' timer is enabled.
                EndProgram()
            End If

            NotifyIcon.Visible = True
            Timer1.Enabled = True

        Catch ex As Exception
            Me.WriteToEventLog("InitializeNotifyIcon error:" & vbCrLf & vbCrLf & ex.Message, EventLogEntryType.Error)
            EndProgram()
        End Try

    End Sub


    Private Sub NotifyIcon_DoubleClick(ByVal sender As Object, _
                                        ByVal e As EventArgs) Handles NotifyIcon.DoubleClick

        Try

            ' Acts on the status held by the controller from the last scan, so a double-click
            ' toggles between stopping and starting.
            If ResponseService.Status.ToString.Trim.ToUpper = "RUNNING" Then
                StopService(sender, e)
            Else
                StartService(sender, e)
            End If

        Catch ex As Exception
            Me.WriteToEventLog("NotifyIcon_DoubleClick error:" & vbCrLf & vbCrLf & ex.Message, EventLogEntryType.Error)
        End Try

    End Sub


    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed

        ' Disabled for the duration of the tick and enabled again at the end, so ticks do not
        ' overlap while the scan or a message box is still running.
        Timer1.Enabled = False

        Dim oServices() As ServiceController
        Dim blnFoundResponseService As Boolean

        Try

            blnFoundResponseService = False
            oServices = ServiceProcess.ServiceController.GetServices()

            For Each ResponseService In oServices

                If ResponseService.ServiceName.Trim.ToUpper = "FACCONSOLERESPONSESERVICE" Then

                    If ResponseService.Status.ToString.Trim.ToUpper = "RUNNING" Then
                        NotifyIcon.ContextMenu.MenuItems(0).Enabled = False
                        NotifyIcon.ContextMenu.MenuItems(1).Enabled = True
                    Else
                        NotifyIcon.ContextMenu.MenuItems(0).Enabled = True
                        NotifyIcon.ContextMenu.MenuItems(1).Enabled = False
                    End If

                    blnFoundResponseService = True

                    Exit For

                End If

            Next

            ' The menu is updated inside the loop; this block only chooses the icon and tooltip.
            If blnFoundResponseService = True Then

                If ResponseService.Status.ToString.Trim.ToUpper = "RUNNING" Then
                    ' Steps through six frames by reading the current tooltip: "Processing
                    ' Responses." becomes ".." with Sending2Icon, and six dots wraps back to one
                    ' dot with Sending1Icon. Any other text starts at frame one.
                    If NotifyIcon.Text = "Processing Responses......" Then
                        NotifyIcon.Icon = Sending1Icon
                        NotifyIcon.Text = "Processing Responses."
                    ElseIf NotifyIcon.Text = "Processing Responses." Then
                        NotifyIcon.Icon = Sending2Icon
                        NotifyIcon.Text = "Processing Responses.."
                    ElseIf NotifyIcon.Text = "Processing Responses.." Then
                        NotifyIcon.Icon = Sending3Icon
                        NotifyIcon.Text = "Processing Responses..."
                    ElseIf NotifyIcon.Text = "Processing Responses..." Then
                        NotifyIcon.Icon = Sending4Icon
                        NotifyIcon.Text = "Processing Responses...."
                    ElseIf NotifyIcon.Text = "Processing Responses...." Then
                        NotifyIcon.Icon = Sending5Icon
                        NotifyIcon.Text = "Processing Responses....."
                    ElseIf NotifyIcon.Text = "Processing Responses....." Then
                        NotifyIcon.Icon = Sending6Icon
                        NotifyIcon.Text = "Processing Responses......"
                    Else
                        NotifyIcon.Icon = Sending1Icon
                        NotifyIcon.Text = "Processing Responses."
                    End If
                Else
                    ' Any non-running status, including pending states, shows the off icon.
                    NotifyIcon.Icon = SendingOffIcon
                    NotifyIcon.Text = "Processing Stopped (Response Service)"
                End If

            Else
                Me.WriteToEventLog("Unable to locate FAC Console Response Service.", EventLogEntryType.Error)
                MessageBox.Show("Unable to locate FAC Console Response Service.  Exiting program.")
                EndProgram()
            End If

        Catch ex As Exception
            ' Errors are only logged, and the timer is still enabled again below, so polling
            ' continues after a failed tick.
            Me.WriteToEventLog("Timer1_Elapsed error:" & vbCrLf & vbCrLf & ex.Message, EventLogEntryType.Error)
        End Try

        Timer1.Enabled = True

    End Sub


    Private Sub StartService(ByVal sender As Object, ByVal e As EventArgs)

        Try

            ' If the service is already running or cannot be started, the exception goes to the
            ' handler below and the menu is left as it was.
            ResponseService.Start()
            ' The UI and the timer stay blocked until the service reports Running, or for at most
            ' 30 seconds, after which the wait fails.
            ResponseService.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))

            NotifyIcon.ContextMenu.MenuItems(0).Enabled = False
            NotifyIcon.ContextMenu.MenuItems(1).Enabled = True

        Catch ex As Exception
            Me.WriteToEventLog("Unable to start FAC Console Response Service.  Please go to the Service Control Manager on your computer and try to start the service manually for more detailed error information.", EventLogEntryType.Error)
            MessageBox.Show("Unable to start FAC Console Response Service.  Please go to the Service Control Manager on your computer and try to start the service manually for more detailed error information.")
        End Try

    End Sub


    Private Sub StopService(ByVal sender As Object, ByVal e As EventArgs)

        Try

            ResponseService.Stop()
            ' Waits up to two minutes for Stopped. A timeout throws and reaches the handler, which
            ' leaves the menu unchanged.
            ResponseService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(2))

            NotifyIcon.ContextMenu.MenuItems(0).Enabled = True
            NotifyIcon.ContextMenu.MenuItems(1).Enabled = False

        Catch ex As Exception
            Me.WriteToEventLog("Unable to stop FAC Console Response Service.  Please go to the Service Control Manager on your computer and try to stop the service manually for more detailed error information.", EventLogEntryType.Error)
            MessageBox.Show("Unable to stop FAC Console Response Service.  Please go to the Service Control Manager on your computer and try to stop the service manually for more detailed error information.")
        End Try

    End Sub

    Private Sub ExitProgram(ByVal sender As Object, ByVal e As EventArgs)
        ' Same shutdown path as the failed-startup and missing-service cases.
        EndProgram()
    End Sub

    Private Sub EndProgram()
        Try
            ' Hides the tray icon first so it does not stay in the tray after the process ends.
            NotifyIcon.Visible = False
            Timer1.Enabled = False
            Me.Close()
            ' The End statement after this ends the process at once, even if the message loop has
            ' not finished exiting.
            Application.Exit()
            End
        Catch ex As Exception
            Me.WriteToEventLog("EndProgram error:" & vbCrLf & vbCrLf & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub WriteToEventLog(ByVal psMessage As String, Optional ByVal poEntryType As EventLogEntryType = EventLogEntryType.Information)

        Try
            ' Created only to supply the local machine name for the log lookup; entries are
            ' written through the shared EventLog methods.
            Dim objEventLog As New System.Diagnostics.EventLog()
            Dim strLogName As String = "FAC Console"
            Dim strSource As String = "Response Service FE"

            If EventLog.SourceExists(strSource) Then
                ' If the source is registered to a different log, it is deleted and registered
                ' again under "FAC Console" so that entries go to that log.
                If EventLog.LogNameFromSourceName(strSource, objEventLog.MachineName) <> strLogName Then
                    EventLog.DeleteEventSource(strSource)
                    EventLog.CreateEventSource(strSource, strLogName)
                End If
            Else
                EventLog.CreateEventSource(strSource, strLogName)
            End If

            ' Exceptions from registering the source or writing the entry are swallowed, so a
            ' failed log write never interrupts the caller.
            EventLog.WriteEntry(strSource, psMessage, poEntryType)

        Catch loException As Exception
            'do nothing
        End Try
    End Sub


End Class
