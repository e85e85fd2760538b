Imports System.ServiceProcess
Imports System.Threading

Partial Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    ''' <summary>
    ''' The handler is attached only after InitializeComponent because that call creates the timer.
    ''' With AutoReset off, the timer fires once, 20 seconds after start, unless the handler
    ''' restarts it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        AddHandler SenderServiceTimer.Elapsed, AddressOf SenderServiceTimer_Elapsed
    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' NOTE: All other services this solution has come from this one
        ' service.  You can change the code here to do something other
        ' than start the FAC Console Sender Service
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run blocks until every service in the array has stopped, so Main returns only at
        ' shutdown.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents SenderServiceTimer As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SenderServiceTimer = New System.Timers.Timer()
        CType(Me.SenderServiceTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'SenderServiceTimer
        '
        Me.SenderServiceTimer.AutoReset = False
        Me.SenderServiceTimer.Enabled = True
        Me.SenderServiceTimer.Interval = 20000
        '
        'Sender Service
        '
        Me.ServiceName = "FACConsoleSenderService"
        CType(Me.SenderServiceTimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    Private coConfiguration As Configuration 'Configuration for the project
    Private coUtility As Utility 'Utility defined objects and functions for the project
    Private coDataAccess As DataAccess 'data access class for the project
    Private SendThread() As Thread 'thread for processing requests
    Private FACCase() As FACCase
    Private cbServiceRunning As Boolean 'boolean to control when the Service is running
    Private cbFinished As Boolean 'set when the service is finished

    ''' <summary>
    ''' Settings, utility and data access are all built before the running flag is set. A failure
    ''' partway through leaves the service marked as not running.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method is called when the
        ' service is started
        Try
            'Create the Configuration object and assign it to the class variable.
            'This does no parsing of parameters from the commandline, just reads
            'From the app.config file
            coConfiguration = New Configuration()
            ' This reads app.config. A missing or bad setting throws here and is handled by the
            ' catch below.
            coConfiguration.Load()

            'Create an instance of the Utility class
            coUtility = New Utility(coConfiguration)

            'Create an instance of the DataAccess class
            coDataAccess = New DataAccess(coConfiguration.DatabaseProvider)

            'create an array of threads
            ReDim FACCase(coConfiguration.ThreadCount - 1)
            ' Both arrays hold ThreadCount slots, indexed from 0 to ThreadCount - 1. For example,
            ' a ThreadCount of 4 gives slots 0 to 3, and 0 gives empty arrays.
            ReDim SendThread(coConfiguration.ThreadCount - 1)

            cbServiceRunning = True
            cbFinished = False
        Catch loEx As Exception
            ' This writes through the service's own EventLog property. End then terminates the
            ' whole process at once, without running OnStop.
            EventLog.WriteEntry("FAC Console" & vbCrLf & vbCrLf & "OnStart Error:" & vbCrLf & vbCrLf & loEx.ToString)
            End
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Try
            ' Clearing this flag is the only stop signal given to the workers. Stopping then waits
            ' for cbFinished.
            cbServiceRunning = False
            Dim ldStartTime As Date = Now
            While Not cbFinished
                'Give the sender up to one minute to clean up threads.
                'The threads can handle themselves.  If job is interrrupted, the
                'requestor will wait indefinitely.
                If DateAdd(DateInterval.Minute, 1, ldStartTime) <= Now Then
                    Exit While
                End If

                ' The flag is polled once a second. The loop gives up after one minute, even if
                ' the workers have not finished.
                System.Threading.Thread.Sleep(1000)
            End While
        Catch ex As Exception
            EventLog.WriteEntry("FAC Console" & vbCrLf & vbCrLf & "OnStop Error:" & vbCrLf & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The timer fires once; this loop then runs until OnStop clears cbServiceRunning. Each pass gives
    ''' every case with Pending rows to a free worker slot and waits for all of them, sends the daily
    ''' report when it is due, then waits Interval.
    ''' </summary>
    Private Sub SenderServiceTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim loData As DataTable
        Dim loRow As DataRow
        Dim loReports As Reports
        Dim liSlot As Integer
        Dim ldNextPass As Date

        Try
            Do While cbServiceRunning
                If coConfiguration.SendingEnabled And coConfiguration.SendCases() And Not coConfiguration.CasesSent Then
                    coDataAccess.Open(coConfiguration.DatabaseConnectionString)
                    loData = coDataAccess.Execute("SELECT DISTINCT ID FROM XMLSendQueue WHERE SendStatus = {0} ORDER BY ID", "Pending").Tables(0)
                    coDataAccess.Close()

                    For Each loRow In loData.Rows
                        liSlot = WaitForFreeSlot()
                        FACCase(liSlot) = New FACCase(coConfiguration)
                        FACCase(liSlot).CaseID = CStr(loRow("ID"))
                        SendThread(liSlot) = New Thread(AddressOf FACCase(liSlot).Send)
                        SendThread(liSlot).Start()
                    Next loRow
                    loData.Dispose()
                    WaitForThreads()

                    ' With a start time the cases go once in that hour; without one, every pass.
                    If coConfiguration.StartTime.Trim <> "" Then
                        coConfiguration.CasesSent = True
                    End If
                End If

                If coConfiguration.SendReports() And Not coConfiguration.ReportsSent Then
                    loReports = New Reports(coConfiguration)
                    loReports.Send()
                    coConfiguration.UpdateReportTime()
                End If

                ' Wait in steps of at most a second so that a stop is seen at once.
                ldNextPass = Now.AddMilliseconds(coConfiguration.Interval)
                Do While cbServiceRunning And Now < ldNextPass
                    Thread.Sleep(CInt(Math.Min(1000, (ldNextPass - Now).TotalMilliseconds + 1)))
                Loop
            Loop
        Catch loEx As Exception
            coUtility.WriteToEventLog("Main Processing Loop error:" & vbCrLf & vbCrLf & loEx.ToString, EventLogEntryType.Error)
        End Try

        WaitForThreads()
        cbFinished = True
    End Sub

    ''' <summary>The index of a slot whose worker is not running, waiting until there is one.</summary>
    Private Function WaitForFreeSlot() As Integer
        Dim liSlot As Integer
        Do
            For liSlot = 0 To SendThread.Length - 1
                If SendThread(liSlot) Is Nothing OrElse Not SendThread(liSlot).IsAlive Then
                    Return liSlot
                End If
            Next
            Thread.Sleep(100)
        Loop
    End Function

    Private Sub WaitForThreads()
        Dim loThread As Thread
        For Each loThread In SendThread
            If Not loThread Is Nothing Then
                loThread.Join()
            End If
        Next
    End Sub

End Class

'Installer class to provide the service with the correct
'information from the Server Explorer. Please not that 
'properties of the serviceProcessInstaller1 should be set
'with values either in the Server Explorer (Name, DisplayName
'and Description) or from the ServiceName property of 
'serviceInstaller1.
<System.ComponentModel.RunInstallerAttribute(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    ''' <summary>
    ''' The installer registers the service for manual start and makes it depend on Eventlog, so
    ''' logging is available before the service runs.
    ''' </summary>
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.DisplayName = "FAC Console Sender Service"
        Me.ServiceInstaller1.ServiceName = "FACConsoleSenderService"
        Me.ServiceInstaller1.ServicesDependedOn = New String() {"Eventlog"}
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Manual
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

#End Region

End Class
