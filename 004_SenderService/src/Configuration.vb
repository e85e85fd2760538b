Imports System.Reflection
Imports System.Xml

''' <summary>
''' Holds the service settings read from config.xml and the ConfigInfo table, plus flags for whether
''' reports and cases have already gone out in the current hour.
''' </summary>
Public Class Configuration
    Public DatabaseConnectionString As String = ""
    Public ThreadCount As Integer = 0
    Public SendingEnabled As Boolean = False
    Public EmailServer As String = ""
    Public ReportSendTime As Integer = 0
    Public ReportsSent As Boolean = False
    Public CasesSent As Boolean = False
    Public Interval As Integer = 20000
    Public StartTime As String = ""
    Public DatabaseProvider As Provider

    Private coUtility As New Utility(Me)
    Public ReportDate As Date

    Public  Sub Load()



        Dim lcPath As String
        Dim lcConfigFile As XmlDocument
        Dim lcDataAccess As DataAccess
        Dim laDataTable As DataTable


        ' Strips the file name from the assembly path, so "C:\Svc\Sender.exe" gives "C:\Svc" and
        ' config.xml is read from beside the executable.
        lcPath = [Assembly].GetExecutingAssembly.Location
        lcPath = lcPath.Substring(0, lcPath.LastIndexOf(IO.Path.DirectorySeparatorChar))

        lcConfigFile = New XmlDocument
        lcConfigFile.Load(lcPath & "\config.xml")

        DatabaseConnectionString = lcConfigFile.SelectSingleNode("/Application/Database/Connection[@id='FAC']").InnerText().Trim

        ' A missing provider attribute and any unrecognised value both fall back to OleDb. The
        ' match ignores case.
        If lcConfigFile.SelectSingleNode("/Application/Database/Connection[@id='FAC']/@provider") Is Nothing Then
            DatabaseProvider = Provider.OleDb
        Else
            Select Case lcConfigFile.SelectSingleNode("/Application/Database/Connection[@id='FAC']/@provider").InnerText().Trim.ToUpper
                Case "ORACLE"
                    DatabaseProvider = Provider.Oracle
                Case "SQLSERVER"
                    DatabaseProvider = Provider.SqlServer
                Case Else
                    DatabaseProvider = Provider.OleDb
            End Select
        End If

        lcConfigFile = Nothing

        ' Runs after DatabaseProvider is set so the test uses the right driver. It throws, so no
        ' settings are read from an unreachable database.
        Check()

        'Get the additional info from the database
        lcDataAccess = New DataAccess(DatabaseProvider)
        lcDataAccess.Open(DatabaseConnectionString)
        ' Each lookup reads Rows(0), so a missing ConfigKey row throws and stops the load.
        laDataTable = lcDataAccess.Execute("SELECT TextValue FROM ConfigInfo WHERE ConfigKey = '" & "Email" & "'").Tables(0)
        EmailServer = coUtility.CleanDBNull(laDataTable.Rows(0).Item("TextValue"))
        laDataTable = Nothing

        laDataTable = lcDataAccess.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = '" & "SendingEnabled" & "'").Tables(0)
        ' A nonzero LongValue converts to True and zero to False.
        SendingEnabled = laDataTable.Rows(0).Item("LongValue")
        laDataTable = Nothing

        laDataTable = lcDataAccess.Execute("SELECT TextValue FROM ConfigInfo WHERE ConfigKey = '" & "SenderApp_StartTime" & "'").Tables(0)
        StartTime = coUtility.CleanDBNull(laDataTable.Rows(0).Item("TextValue"))
        laDataTable = Nothing

        If StartTime.Trim = "" Then
            laDataTable = lcDataAccess.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = '" & "SenderApp_Interval" & "'").Tables(0)
            ' LongValue is in seconds, so 30 becomes 30000 ms.
            Interval = laDataTable.Rows(0).Item("LongValue") * 1000
            laDataTable.Dispose()
        Else
            ' With a fixed start time, polling every 15 minutes still checks several times inside
            ' the scheduled hour.
            Interval = 900000
        End If

        laDataTable = lcDataAccess.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = '" & "SenderApp_Threads" & "'").Tables(0)
        ThreadCount = laDataTable.Rows(0).Item("LongValue")
        laDataTable = Nothing

        laDataTable = lcDataAccess.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = '" & "SenderApp_ReportSendTime" & "'").Tables(0)
        ReportSendTime = laDataTable.Rows(0).Item("LongValue")
        laDataTable = Nothing

        laDataTable = lcDataAccess.Execute("SELECT TextValue FROM ConfigInfo WHERE ConfigKey = '" & "SenderApp_ReportDate" & "'").Tables(0)
        ReportDate = coUtility.CleanDBNull(laDataTable.Rows(0).Item("TextValue"))

        lcDataAccess.Close()
        lcDataAccess = Nothing
        laDataTable.Dispose()
        laDataTable = Nothing

    End Sub

    ''' <summary>
    ''' Stores only today's date with no time part. It also sets ReportsSent so the same hour is not
    ''' reported twice.
    ''' </summary>
    Public Sub UpdateReportTime()
        'This routine sets the date of the last report sent to the database

        Dim lcDate As Date = Now.Date
        Dim lcDataAccess As DataAccess

        lcDataAccess = New DataAccess(DatabaseProvider)
        lcDataAccess.Open(DatabaseConnectionString)
        lcDataAccess.Execute("UPDATE ConfigInfo SET TextValue = " & coUtility.SQLDate(lcDate) & " WHERE ConfigKey = '" & "SenderApp_ReportDate" & "'")
        lcDataAccess.Close()
        lcDataAccess = Nothing

        ReportDate = lcDate
        ReportsSent = True

    End Sub

    ''' <summary>
    ''' ReportSendTime is an hour from 0 to 23, and reports are due for that whole hour. ReportsSent
    ''' is cleared only outside that hour, so a flag set during the hour stays set until the hour
    ''' passes.
    ''' </summary>
    Public Function SendReports() As Boolean

        If ReportSendTime = Now.Hour Then
            Return True
        Else
            ReportsSent = False
            Return False
        End If

    End Function

    Public Function SendCases() As Boolean
        Dim loSchedDate As Date

        ' With no start time, cases are always due and the sent flag never stays set.
        If StartTime.Trim = "" Then
            CasesSent = False
            Return True
        End If

        loSchedDate = Now

        ' The month/day/year string is parsed in that order whatever the current culture. Only
        ' the hour is compared, so a StartTime of "14:30" makes cases due from 14:00 to 14:59.
        loSchedDate = Date.Parse(loSchedDate.Month & "/" & loSchedDate.Day & "/" & loSchedDate.Year & " " & StartTime, Globalization.CultureInfo.InvariantCulture)

        If loSchedDate.Hour = Now.Hour Then
            Return True
        Else
            CasesSent = False
            Return False
        End If
    End Function

    Private Sub Check()
        Dim loDataAccess As New DataAccess(DatabaseProvider)

        If Not loDataAccess.Open(DatabaseConnectionString) Then
            Throw New Exception("Unable to connect to FAC Console database.")
        End If

        loDataAccess.Close()
        loDataAccess = Nothing

    End Sub


End Class
