Imports System
Imports Microsoft.VisualBasic

''' <summary>
''' Universal utility class for setting up paths, manipulating data, 
''' delivery or formatting.
''' </summary>
Public Class Utility

	Private coConfiguration As Configuration

    Public Sub New(ByVal poConfiguration As Configuration)
        coConfiguration = poConfiguration
    End Sub

    ''' <summary>
    ''' Any failure, including lacking rights to create or delete a source, is swallowed, so logging
    ''' never throws and the message is lost.
    ''' </summary>
    Public Sub WriteToEventLog(ByVal psMessage As String, Optional ByVal poEntryType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information)
        Try
            Dim oEventLog As New System.Diagnostics.EventLog
            Dim sLog As String = "FAC Console"
            Dim sSource As String = "Response Service"
            'Check for my src and log that new one is always created
            If System.Diagnostics.EventLog.SourceExists(sSource) Then
                'the source is registered to another log, so remove it so it will be created again
                If System.Diagnostics.EventLog.LogNameFromSourceName(sSource, oEventLog.MachineName) <> sLog Then
                    ' A source can belong to only one log, so it is removed and re-created under
                    ' the right log.
                    System.Diagnostics.EventLog.DeleteEventSource(sSource)
                    'Now create new src.
                    System.Diagnostics.EventLog.CreateEventSource(sSource, sLog)
                End If
            Else
                'Source does not exist create both src and log
                System.Diagnostics.EventLog.CreateEventSource(sSource, sLog)
            End If
            System.Diagnostics.EventLog.WriteEntry(sSource, psMessage, poEntryType)
        Catch ex As Exception
            'Do Nothing...
        End Try
    End Sub

    ''' <summary>
    ''' Removes single quotes and replaces with doubles for SQL insertions
    ''' </summary>
    ''' <param name="psValue">String to clean</param>
    ''' <returns>String</returns>
    ''' <remarks>Uses the REPLACE function.</remarks>
    Public Function SQLClean(ByVal psValue As String) As String
        ' Doubles each single quote, so "it's" becomes "it''s". A Nothing value throws.
        Return psValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Cleans out bad data in a field.
    ''' </summary>
    Public Function CleanDBNull(ByVal psValue As Object) As String
        ' DBNull becomes an empty string; any other value is converted with CType.
        If IsDBNull(psValue) Then
            Return ""
        Else
            Return CType(psValue, String)
        End If
    End Function

    ''' <summary>
    ''' Formats a date string in the correct format for insertion into SQL string.
    ''' </summary>
    ''' <param name="psValue">Date to format</param>
    ''' <returns>String in the format based upon database from system data value.</returns>
    Public Function SQLDate(ByVal psValue As Date) As String
        ' The date text is month, day, year and an AM/PM hour, as the mask expects, whatever the
        ' current culture.
        Dim lsValue As String = psValue.ToString("MM/dd/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
        If coConfiguration.DatabaseProvider = Provider.Oracle Then 'Oracle
            Return "to_date('" & lsValue & "', 'MM/DD/YYYY HH:MI:SS AM')"
        ElseIf coConfiguration.DatabaseProvider = Provider.SqlServer Then 'Ms SQL
            Return "'" & lsValue & "'"
        Else
            ' With no known provider, the OLE DB provider name in the upper-cased connection
            ' string decides the literal form.
            If coConfiguration.DatabaseConnectionString.ToUpper.IndexOf("MSDAORA") > 0 Then
                Return "to_date('" & lsValue & "', 'MM/DD/YYYY HH:MI:SS AM')"
            ElseIf coConfiguration.DatabaseConnectionString.ToUpper.IndexOf("SQLOLEDB") > 0 Then
                Return "'" & lsValue & "'"
            Else
                ' Any other provider gets #-delimited date literals.
                Return "#" & lsValue & "#"  'Access probably, or something else.
            End If
        End If
    End Function

End Class
