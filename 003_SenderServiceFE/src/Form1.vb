' Runs a hidden tray-icon front end for the Windows service whose name matches
' FACCONSOLESENDERSERVICE. The constructor builds the notify icon and its Start/Stop/Exit menu,
' finds the service, and starts Timer1. Each timer tick scans for the service again, refreshes the
' shared SenderService controller, sets which menu items are enabled, and steps the icon through
' its animation while the service runs. The menu items and a double-click start or stop the
' service through that same controller. Errors are written to the event log through
' WriteToEventLog, and EndProgram ends the process.
Imports System.ServiceProcess


Public Class Form1

#Region " Code "
    ''' <summary>
    ''' Sending1 to Sending6 are the animation frames, used in that order while the service runs;
    ''' SendingOff is shown for any other status.
    ''' </summary>
    Private Sending1Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("SenderServiceFE.Sending1.ico"))
    Private Sending2Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("SenderServiceFE.Sending2.ico"))
    Private Sending3Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("SenderServiceFE.Sending3.ico"))
    Private Sending4Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("SenderServiceFE.Sending4.ico"))
    Private Sending5Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("SenderServiceFE.Sending5.ico"))
    Private Sending6Icon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("SenderServiceFE.Sending6.ico"))
    Private SendingOffIcon As New System.Drawing.Icon(GetType(Form1).Assembly.GetManifestResourceStream("SenderServiceFE.SendingOff.ico"))

    ''' <summary>
    ''' The array holds four items. Other methods reach Start as MenuItems(0) and Stop as
    ''' MenuItems(1), so this order must stay fixed.
    ''' </summary>
    Private MenuItems(3) As MenuItem
    ''' <summary>
    ''' The timer, the double-click handler and the Start/Stop handlers all share this field. Each
    ''' scan reassigns it as the loop variable, and Exit For leaves it on the matched service.
    ''' </summary>
    Private SenderService As ServiceController

    Public Sub New()

        InitializeComponent()
        Me.Hide()
        ' The form is never shown, but this still creates its window handle; the tray icon is the
        ' only visible interface.
        Me.CreateHandle()
        InitializeNotifyIcon()

    End Sub

    'The main entry point for the application.
    <STAThread()> Public Shared Sub Main()

        Dim loForm1 As New Form1

        ' The message loop runs with no main form, so closing the form does not end the program;
        ' only EndProgram ends it.
        Application.Run()

    End Sub

    Private Sub InitializeNotifyIcon()
        Dim loSenderServices() As ServiceController
        Dim lbSenderServiceFound As Boolean
        Dim loContextMenu As ContextMenu

        Try

            'Create NotifyIcon
            NotifyIcon = New NotifyIcon
            ' This frame stays on the icon until the first timer tick replaces it.
            NotifyIcon.Icon = Me.Sending6Icon
            NotifyIcon.Text = "FAC Console Sender Service"

            ' Attach a context menu.
            Me.MenuItems(0) = New MenuItem("Start", AddressOf Me.StartService)
            Me.MenuItems(1) = New MenuItem("Stop", AddressOf Me.StopService)
            Me.MenuItems(2) = New MenuItem("-")
            Me.MenuItems(3) = New MenuItem("Exit", AddressOf ExitProgram)
            loContextMenu = New ContextMenu(Me.MenuItems)
            NotifyIcon.ContextMenu = loContextMenu

            'Locate the sender service
            lbSenderServiceFound = False
            ' The name check trims and upper-cases both sides, so it ignores case and surrounding
            ' spaces, and the first match wins.
            loSenderServices = ServiceController.GetServices
            For Each Me.SenderService In loSenderServices
                If Me.SenderService.ServiceName.Trim.ToUpper = "FACCONSOLESENDERSERVICE" Then

                    'Set the context menu item
                    If Me.SenderService.Status.ToString.Trim.ToUpper = "RUNNING" Then
                        Me.NotifyIcon.ContextMenu.MenuItems(0).Enabled = False
                        Me.NotifyIcon.ContextMenu.MenuItems(1).Enabled = True
                    Else
                        Me.NotifyIcon.ContextMenu.MenuItems(0).Enabled = True
                        Me.NotifyIcon.ContextMenu.MenuItems(1).Enabled = False
                    End If
                    lbSenderServiceFound = True
                    Exit For
                End If
            Next

            ' If the service is not found, the program logs the problem, tells the user and exits
            ' before the icon or timer is ever turned on.
            If lbSenderServiceFound = False Then
                'End program if service was not located
                WriteToEventLog("Unable to locate FAC Console Sender Service.", EventLogEntryType.Error)
                MessageBox.Show("Unable to locate FAC Console Sender Service.  Exiting program.")
                EndProgram()
            End If

            'Display icon
            NotifyIcon.Visible = True

            'Start timer
            Me.Timer1.Enabled = True

        Catch ex As Exception
            ' Any failure during setup is logged and ends the program.
            WriteToEventLog("InitializeNotifyIcon error:" & vbNewLine & vbNewLine & ex.Message, EventLogEntryType.Error)
            EndProgram()

        End Try

    End Sub

    Private Sub NotifyIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon.DoubleClick
        Try
            ' A double-click toggles the service: Running leads to a stop, and every other status
            ' leads to a start.
            If Me.SenderService.Status.ToString.Trim.ToUpper = "RUNNING" Then
                Me.StopService(sender, e)
            Else
                Me.StartService(sender, e)
            End If

        Catch ex As Exception
            WriteToEventLog("NotifyIcon_DoubleClick error:" & vbNewLine & vbNewLine & ex.Message, EventLogEntryType.Error)

        End Try
    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' Timer1 is off for the whole tick so a slow scan or an open message box cannot overlap
        ' the next Elapsed event. It is turned back on at the end of the tick even after an
        ' exception.
        Me.Timer1.Enabled = False

        Dim loSenderServices() As ServiceController
        Dim lbSenderServiceFound As Boolean

        Try
            lbSenderServiceFound = False
            loSenderServices = ServiceController.GetServices
            ' Each tick replaces SenderService with a freshly listed controller, so later Start,
            ' Stop and double-click actions use the current state.
            For Each Me.SenderService In loSenderServices
                If Me.SenderService.ServiceName.Trim.ToUpper = "FACCONSOLESENDERSERVICE" Then
                    'Set the context menu item
                    If Me.SenderService.Status.ToString.Trim.ToUpper = "RUNNING" Then
                        Me.NotifyIcon.ContextMenu.MenuItems(0).Enabled = False
                        Me.NotifyIcon.ContextMenu.MenuItems(1).Enabled = True
                    Else
                        Me.NotifyIcon.ContextMenu.MenuItems(0).Enabled = True
                        Me.NotifyIcon.ContextMenu.MenuItems(1).Enabled = False
                    End If

                    lbSenderServiceFound = True
                    Exit For
                End If
            Next

            'End program if service is not located
            If lbSenderServiceFound = False Then
                WriteToEventLog("Unable to locate FAC Console Sender Service.", EventLogEntryType.Error)
                MessageBox.Show("Unable to locate FAC Console Sender Service.  Exiting program.")
                EndProgram()
            End If

            'Display icon with 6 second animation effect
            If lbSenderServiceFound = True Then
                ' The next frame is chosen from the current tooltip text. For example, "Processing
                ' Cases..." with three dots becomes Sending4 and four dots, and six dots wraps
                ' back to Sending1 and one dot.
                If Me.SenderService.Status.ToString.Trim.ToUpper = "RUNNING" Then
                    If Me.NotifyIcon.Text = "Processing Cases......" Then
                        Me.NotifyIcon.Icon = Me.Sending1Icon
                        Me.NotifyIcon.Text = "Processing Cases."

                    ElseIf Me.NotifyIcon.Text = "Processing Cases." Then
                        Me.NotifyIcon.Icon = Me.Sending2Icon
                        Me.NotifyIcon.Text = "Processing Cases.."

                    ElseIf Me.NotifyIcon.Text = "Processing Cases.." Then
                        Me.NotifyIcon.Icon = Me.Sending3Icon
                        Me.NotifyIcon.Text = "Processing Cases..."

                    ElseIf Me.NotifyIcon.Text = "Processing Cases..." Then
                        Me.NotifyIcon.Icon = Me.Sending4Icon
                        Me.NotifyIcon.Text = "Processing Cases...."

                    ElseIf Me.NotifyIcon.Text = "Processing Cases...." Then
                        Me.NotifyIcon.Icon = Me.Sending5Icon
                        Me.NotifyIcon.Text = "Processing Cases....."

                    ElseIf Me.NotifyIcon.Text = "Processing Cases....." Then
                        Me.NotifyIcon.Icon = Me.Sending6Icon
                        Me.NotifyIcon.Text = "Processing Cases......"

                    Else
                        ' Any unmatched text, such as the startup tooltip or the stopped text,
                        ' restarts the animation at the first frame.
                        Me.NotifyIcon.Icon = Me.Sending1Icon
                        Me.NotifyIcon.Text = "Processing Cases."
                    End If
                Else
                    ' Once the service runs again, this tooltip matches no frame, so the animation
                    ' restarts at frame 1.
                    Me.NotifyIcon.Icon = Me.SendingOffIcon
                    Me.NotifyIcon.Text = "Processing Stopped (Sender Service)"
                End If

            End If
        Catch ex As Exception
            WriteToEventLog("Timer1_Elapsed error:" & vbNewLine & vbNewLine & ex.Message, EventLogEntryType.Error)

        End Try
        Me.Timer1.Enabled = True
    End Sub

    Private Sub StartService(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            ' If the start fails or the 30-second wait expires, the exception goes to the catch
            ' block and the menu state is left unchanged.
            Me.SenderService.Start()
            ' This waits on the UI thread until the service reports Running, or fails after 30
            ' seconds. The menu changes only after that.
            Me.SenderService.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            Me.NotifyIcon.ContextMenu.MenuItems(0).Enabled = False
            Me.NotifyIcon.ContextMenu.MenuItems(1).Enabled = True

        Catch ex As Exception
            WriteToEventLog("Unable to start FAC Console Sender Service.  Please go to the Service Control Manager on your computer and try to start the service manually for more detailed error information.", EventLogEntryType.Error)
            MessageBox.Show("Unable to start FAC Console Sender Service.  Please go to the Service Control Manager on your computer and try to start the service manually for more detailed error information.")

        End Try


    End Sub

    Private Sub StopService(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            Me.SenderService.Stop()
            ' The UI thread blocks for up to two minutes waiting for Stopped. A timeout throws
            ' into the catch block, so the menu is not switched.
            Me.SenderService.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(2))
            Me.NotifyIcon.ContextMenu.MenuItems(0).Enabled = True
            Me.NotifyIcon.ContextMenu.MenuItems(1).Enabled = False

        Catch ex As Exception
            WriteToEventLog("Unable to stop FAC Console Sender Service.  Please go to the Service Control Manager on your computer and try to stop the service manually for more detailed error information.", EventLogEntryType.Error)
            MessageBox.Show("Unable to stop FAC Console Sender Service.  Please go to the Service Control Manager on your computer and try to stop the service manually for more detailed error information.")

        End Try


    End Sub

    Private Sub ExitProgram(ByVal sender As Object, ByVal e As System.EventArgs)
        ' This is the handler for the Exit menu item; it shares the same shutdown path used when
        ' the service is missing.
        EndProgram()
    End Sub

    Private Sub EndProgram()
        Try
            ' The icon is hidden first so it does not stay in the tray. Then Close,
            ' Application.Exit and End run in turn, and End stops the process at once.
            Me.NotifyIcon.Visible = False
            Me.Timer1.Enabled = False
            Me.Close()
            Application.Exit()
            End
        Catch ex As Exception
            WriteToEventLog("EndProgram error:" & vbNewLine & vbNewLine & ex.Message, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' The source "Sender Service FE" is registered under the "FAC Console" log, moving it there if
    ''' it is registered to a different log, and then the message is written. Creating or deleting a
    ''' source needs administrative rights. Any exception is swallowed, so logging never interrupts
    ''' the caller.
    ''' </summary>
    Public Sub WriteToEventLog(ByVal psMessage As String, Optional ByVal poEntryType As EventLogEntryType = EventLogEntryType.Information)

        Try
            Dim oEventLog As New EventLog
            Dim lsEventLogName As String = "FAC Console"
            Dim lsSource As String = "Sender Service FE"

            If EventLog.SourceExists(lsSource) = True Then
                ' A new EventLog targets the local machine by default, so this compares the
                ' source's current log on this computer.
                If EventLog.LogNameFromSourceName(lsSource, oEventLog.MachineName) <> lsEventLogName Then
                    EventLog.DeleteEventSource(lsSource)
                    EventLog.CreateEventSource(lsSource, lsEventLogName)
                End If
            Else
                EventLog.CreateEventSource(lsSource, lsEventLogName)
            End If
            ' If the caller passes no entry type, the entry is written as Information.
            EventLog.WriteEntry(lsSource, psMessage, poEntryType)

        Catch ex As Exception
            'In the event we are unable to write to the event log, fail gracefully as there is nothing the user can do

        End Try
    End Sub

#End Region


End Class
