' Reads the database connection string and provider from config.xml in the running assembly's
' folder, confirms that the database opens, then loads the remaining sender settings from the
' ConfigInfo table. Load must run before the other members, since they rely on the connection
' settings, StartTime and ReportSendTime it fills in. SendReports and SendCases compare the
' current hour with the configured hour and clear ReportsSent or CasesSent outside that hour.
' UpdateReportTime stores today's date and sets ReportsSent. Each method opens and closes its own
' DataAccess.
Imports System.Reflection
Imports System.Xml

Public Class Configuration
    Public DatabaseConnectionString As String = ""
    Public ThreadCount As Integer = 0
    Public SendingEnabled As Boolean = False
    Public EmailServer As String = ""
    Public ReportSendTime As Integer = 0
    Public ReportsSent As Boolean = False
    Public CasesSent As Boolean = False
    ''' <summary>
    ''' Milliseconds. Load always overwrites this, so 20000 applies only to an instance whose Load
    ''' has not run.
    ''' </summary>
    Public Interval As Integer = 20000
    Public StartTime As String = ""
    Public DatabaseProvider As Provider

    ''' <summary>
    ''' Built with a reference to this instance during field initialization, and used for
    ''' CleanDBNull and SQLDate.
    ''' </summary>
    Private coUtility As New Utility(Me)
    Public ReportDate As Date

    Public  Sub Load()



        Dim lsPath As String
        Dim loConfigFile As XmlDocument
        Dim loDataAccess As DataAccess
        Dim loDataTable As DataTable


        lsPath = [Assembly].GetExecutingAssembly.Location
        ' Cuts the path at its last directory separator to keep only the folder, so a location of
        ' C:\App\Sender.exe gives C:\App.
        lsPath = lsPath.Substring(0, lsPath.LastIndexOf(IO.Path.DirectorySeparatorChar))

        loConfigFile = New XmlDocument
        loConfigFile.Load(lsPath & "\config.xml")

        ' If no Connection node has id FAC, SelectSingleNode returns Nothing and reading InnerText
        ' throws.
        DatabaseConnectionString = loConfigFile.SelectSingleNode("/Application/Database/Connection[@id='FAC']").InnerText().Trim

        ' A missing provider attribute means OleDb. Otherwise the value is trimmed and
        ' upper-cased, so " oracle " selects Oracle, and any unrecognised value also falls back to
        ' OleDb.
        If loConfigFile.SelectSingleNode("/Application/Database/Connection[@id='FAC']/@provider") Is Nothing Then
            DatabaseProvider = Provider.OleDb
        Else
            Select Case loConfigFile.SelectSingleNode("/Application/Database/Connection[@id='FAC']/@provider").InnerText().Trim.ToUpper
                Case "ORACLE"
                    DatabaseProvider = Provider.Oracle
                Case "SQLSERVER"
                    DatabaseProvider = Provider.SqlServer
                Case Else
                    DatabaseProvider = Provider.OleDb
            End Select
        End If

        loConfigFile = Nothing

        ' Runs before any query, so an unreachable database ends Load with one explicit exception.
        Check()

        'Get the additional info from the database
        loDataAccess = New DataAccess(DatabaseProvider)
        loDataAccess.Open(DatabaseConnectionString)
        ' Each lookup reads Rows(0), so a missing ConfigKey row throws here instead of leaving a
        ' default.
        loDataTable = loDataAccess.Execute("SELECT TextValue FROM ConfigInfo WHERE ConfigKey = 'Email'").Tables(0)
        EmailServer = coUtility.CleanDBNull(loDataTable.Rows(0).Item("TextValue"))
        loDataTable = Nothing

        loDataTable = loDataAccess.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'SendingEnabled'").Tables(0)
        ' The numeric value is converted to Boolean: 0 gives False and any other number gives
        ' True.
        SendingEnabled = loDataTable.Rows(0).Item("LongValue")
        loDataTable = Nothing

        loDataTable = loDataAccess.Execute("SELECT TextValue FROM ConfigInfo WHERE ConfigKey = 'SenderApp_StartTime'").Tables(0)
        StartTime = coUtility.CleanDBNull(loDataTable.Rows(0).Item("TextValue"))
        loDataTable = Nothing

        ' A blank StartTime means cases are sent by interval, and SenderApp_Interval is in
        ' seconds, so 30 gives 30000 ms. Any StartTime fixes polling at 900000 ms (15 minutes),
        ' and SendCases then decides by hour.
        If StartTime.Trim = "" Then
            loDataTable = loDataAccess.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'SenderApp_Interval'").Tables(0)
            Interval = loDataTable.Rows(0).Item("LongValue") * 1000
            loDataTable.Dispose()
        Else
            Interval = 900000
        End If

        loDataTable = loDataAccess.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'SenderApp_Threads'").Tables(0)
        ThreadCount = loDataTable.Rows(0).Item("LongValue")
        loDataTable = Nothing

        loDataTable = loDataAccess.Execute("SELECT LongValue FROM ConfigInfo WHERE ConfigKey = 'SenderApp_ReportSendTime'").Tables(0)
        ReportSendTime = loDataTable.Rows(0).Item("LongValue")
        loDataTable = Nothing

        loDataTable = loDataAccess.Execute("SELECT TextValue FROM ConfigInfo WHERE ConfigKey = 'SenderApp_ReportDate'").Tables(0)
        ' The cleaned text is converted to a Date on assignment.
        ReportDate = coUtility.CleanDBNull(loDataTable.Rows(0).Item("TextValue"))

        loDataAccess.Close()
        loDataAccess = Nothing
        loDataTable.Dispose()
        loDataTable = Nothing

    End Sub

    ''' <summary>
    ''' Saves today's date with the time removed, formatted by SQLDate into the statement, then
    ''' mirrors it in ReportDate.
    ''' </summary>
    Public Sub UpdateReportTime()
        'This routine sets the date of the last report sent to the database

        Dim ldDate As Date = Now.Date
        Dim loDataAccess As DataAccess

        loDataAccess = New DataAccess(DatabaseProvider)
        loDataAccess.Open(DatabaseConnectionString)
        loDataAccess.Execute("UPDATE ConfigInfo SET TextValue = " & coUtility.SQLDate(ldDate) & " WHERE ConfigKey = 'SenderApp_ReportDate'")
        loDataAccess.Close()
        loDataAccess = Nothing

        ReportDate = ldDate
        ReportsSent = True

    End Sub

    Public Function SendReports() As Boolean

        ' Now.Hour is 0 to 23, so a ReportSendTime of 7 returns True for every call from 07:00 to
        ' 07:59. Any other hour clears ReportsSent for the next window. ReportsSent itself is not
        ' checked here.
        If ReportSendTime = Now.Hour Then
            Return True
        Else
            ReportsSent = False
            Return False
        End If

    End Function

    Public Function SendCases() As Boolean
        Dim ldSchedDate As Date

        ' With no StartTime, cases are always due, and CasesSent is cleared on every call.
        If StartTime.Trim = "" Then
            CasesSent = False
            Return True
        End If

        ldSchedDate = Now

        ' The month/day/year string is parsed in that order whatever the current culture. Only
        ' the hour is compared, so a StartTime of "14:30" makes cases due from 14:00 to 14:59.
        ldSchedDate = Date.Parse(ldSchedDate.Month & "/" & ldSchedDate.Day & "/" & ldSchedDate.Year & " " & StartTime, Globalization.CultureInfo.InvariantCulture)

        If ldSchedDate.Hour = Now.Hour Then
            Return True
        Else
            CasesSent = False
            Return False
        End If
    End Function

    ''' <summary>
    ''' Open reports a failure only by returning False, so this exception is the only error the
    ''' caller sees.
    ''' </summary>
    Private Sub Check()
        Dim loDataAccess As New DataAccess(DatabaseProvider)

        If Not loDataAccess.Open(DatabaseConnectionString) Then
            Throw New Exception("Unable to connect to FAC Console database.")
        End If

        loDataAccess.Close()
        loDataAccess = Nothing

    End Sub


End Class
