Imports Chilkat

Public Class Utility

    Private coConfiguration As Configuration 'Configuration for the project

    Public Sub New(ByVal poConfiguration As Configuration)
        coConfiguration = poConfiguration
    End Sub

    ''' <summary>
    ''' Any failure, including creating the source without admin rights, is swallowed. Logging never
    ''' throws back into the caller.
    ''' </summary>
    Public Sub WriteToEventLog(ByVal psMessage As String, Optional ByVal poEntryType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information)
        Try
            Dim lsLogName As String = "FAC Console"
            Dim lsSourceName As String = "Sender Service"

            ' The source is created on first use and tied to the "FAC Console" log.
            If Not EventLog.SourceExists(lsSourceName) Then
                EventLog.CreateEventSource(lsSourceName, lsLogName)
            End If

            'If EntryType Is nothing take the default of Information.
            EventLog.WriteEntry(lsSourceName, psMessage, poEntryType)
        Catch loEx As Exception
            'nothing left to do...
        End Try
    End Sub

    ''' <summary>
    ''' The three priority headers mark the mail as high priority for different mail clients.
    ''' Failures are logged as warnings and never rethrown.
    ''' </summary>
    Public Sub SendEmail(ByVal psEmailServer As String, ByVal psSenderName As String, ByVal psSenderAddress As String, ByVal psRecipientName As String, ByVal psRecipientAddress As String, ByVal psMessage As String)
        'Created this function to replace repeated code in error handling portion of this file
        Try
            Dim MailMan As New Chilkat.MailMan
            MailMan.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
            MailMan.SmtpHost = psEmailServer
            Dim Email As New Email
            Email.AddHeaderField("X-Priority", "1")
            Email.AddHeaderField("X-MSMail-Priority", "High")
            Email.AddHeaderField("Importance", "High")
            Email.FromName = psSenderName
            Email.FromAddress = psSenderAddress
            Email.AddTo(psRecipientName, psRecipientAddress)
            Email.Subject = "Process Notification"
            Email.Body = psMessage
            ' SendEmail returns False instead of throwing, so the failure is raised here to reach
            ' the warning log.
            If Not MailMan.SendEmail(Email) Then
                Throw New Exception(MailMan.LastErrorHtml.Trim)
            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Only DBNull is replaced, with a fixed string. Every other value, including Nothing, passes
    ''' through unchanged.
    ''' </summary>
    Public Function CleanDBDate(ByVal psValue) As Object
        'This function is to make interfacing with a database easier.
        'This way a date sent to the database will always translate into something SQL Server/Oracle
        'can handle.

        If IsDBNull(psValue) Then
            Return "01/01/1900"
        End If

        Return psValue
    End Function

    Public Function CleanDBNull(ByVal psValue) As Object
        'This is to ensure empty data is not NULL
        If IsDBNull(psValue) Then
            ' DBNull becomes an empty string. Other values are returned as they are.
            Return ""
        End If

        Return psValue
    End Function

    Public Function SQLDate(ByVal psValue As Date) As String

        'This function is like CleanDbDate, but meant to convert a value into
        'date format ODBC recognizes

        ' The date is written month/day/year with AM/PM, as the Oracle mask expects, whatever the
        ' current culture.
        Dim lsValue As String = psValue.ToString("MM/dd/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)

        If coConfiguration.DatabaseProvider = Provider.Oracle Then
            Return "to_date('" & lsValue & "', 'MM/DD/YYYY HH:MI:SS AM')"
        ElseIf coConfiguration.DatabaseProvider = Provider.SqlServer Then
            Return "'" & lsValue & "'"
        Else
            ' When the provider is neither Oracle nor SQL Server, the OLE DB provider named in the
            ' connection string decides the format.
            If coConfiguration.DatabaseConnectionString.ToUpper.IndexOf("MSDAORA") > 0 Then
                Return "to_date('" & lsValue & "', 'MM/DD/YYYY HH:MI:SS AM')"
            ElseIf coConfiguration.DatabaseConnectionString.ToUpper.IndexOf("SQLOLEDB") > 0 Then
                Return "'" & lsValue & "'"
            End If
        End If

        ' The #...# literal form is used when no provider is recognized.
        Return "#" & lsValue & "#"

    End Function

End Class
