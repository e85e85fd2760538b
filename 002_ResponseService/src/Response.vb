Option Explicit On 

Imports System
Imports System.Convert
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Diagnostics
Imports System.Threading
Imports System.Net
Imports System.Xml
Imports System.Globalization

''' <summary>
''' Works through XMLResponseQueue rows for one case and contact. For each row it builds a status
''' request from the stored job and request XML, posts it to the reinsurer, and stores the raw
''' reply. A TXLife reply is then written into the Request, CedingCaseBenefit, Rate and Response
''' tables. Every outcome ends as a queue status of Received, Pending (rescheduled for retry) or
''' Failed.
''' </summary>
Public Class Response

    ''' <summary>
    ''' Attempt count read from the queue row in Process before the row is handled. ResponseError
    ''' uses it to build the "Retry n of m" text, so it only holds a meaningful value while that row
    ''' is being processed.
    ''' </summary>
    Private Retry As Integer

    ' Utilities library
    Private coUtility As Utility

    ' Database access object
    Private coDataAccess As DataAccess

    ' Configuration information
    Private coConfiguration As Configuration

    ''' <summary>
    ''' Only creates the helpers. The database connection is opened later by Process, and every
    ''' private method relies on that open connection.
    ''' </summary>
    Public Sub New(ByVal poConfiguration As Configuration)

        ' Save reference to configuration information
        coConfiguration = poConfiguration
        ' Instantiate Utilities
        coUtility = New Utility(coConfiguration)
        ' Instantiate database connection
        coDataAccess = New DataAccess(coConfiguration.DatabaseProvider)

    End Sub

    ''' <summary>
    ''' psID and psContactID are concatenated unquoted into every SQL statement, so both must be
    ''' numeric text. Each matching queue row is handled inside its own Try, so one bad row is
    ''' marked Failed and the loop carries on. A failure outside that loop, such as opening the
    ''' connection or the initial SELECT, is only logged.
    ''' </summary>
    Public Sub Process(ByVal psID As String, ByVal psContactID As String)

        Dim loDataTable As DataTable
        Dim loRow As DataRow
        Dim loXMLDocument As XmlDocument
        Dim loReinsurerNode As XmlElement
        Dim loRequestXMLDocument As XmlDocument
        Dim loResponseXMLDocument As XmlDocument

        Try

            ' Open database connection
            coDataAccess.Open(coConfiguration.DatabaseConnectionString)

            ' Execute for every matching row in the message queue
            loDataTable = coDataAccess.Execute("SELECT X.ID, X.ContactID, X.JobXML, X.RequestXML, X.Retry FROM XMLResponseQueue X WHERE X.ID = " & psID & " AND X.ContactID = " & psContactID).Tables(0)
            ' Normally at most one row, since the query filters on both ID and ContactID.
            For Each loRow In loDataTable.Rows

                ' Any exception for this row, such as malformed JobXML or a missing node that
                ' raises a NullReferenceException, ends in the catch below and marks the row
                ' Failed without a retry.
                Try

                    ' Indicate response is being attempted
                    ResponseStart(CStr(loRow("ID")), CStr(loRow("ContactID")))

                    ' Get the number of times this response has been attempted
                    Retry = CInt(loRow("Retry"))

                    ' Load the job XML
                    loXMLDocument = New XmlDocument
                    ' JobXML must contain a /Job/REINSURER element; otherwise loReinsurerNode is
                    ' Nothing and the transport lookups further down throw.
                    loXMLDocument.LoadXml(CStr(loRow("JobXML")))

                    ' Get the XML containing the reinsurer transport information
                    loReinsurerNode = CType(loXMLDocument.SelectSingleNode("/Job/REINSURER"), XmlElement)

                    ' Load the request XML
                    loRequestXMLDocument = New XmlDocument
                    ' The stored RequestXML fragment is placed inside the TXLife root after a
                    ' generated UserAuthRequest header. The lines below expect it to contain
                    ' TXLifeRequest with TransType (carrying a tc attribute), TransExeDate and
                    ' TransExeTime, and they throw if any of these is absent.
                    loRequestXMLDocument.LoadXml("<?xml version=""1.0""?><TXLife><UserAuthRequest><VendorApp><VendorName></VendorName><AppName>FAC</AppName><AppVer></AppVer></VendorApp></UserAuthRequest>" & loRow("RequestXML") & "</TXLife>")

                    ' The queue ID is passed as the case ID, so the vendor name comes from the
                    ' first reinsurer on that case's requests.
                    loRequestXMLDocument.SelectSingleNode("/TXLife/UserAuthRequest/VendorApp/VendorName").InnerText = GetReinsurerName(psID)
                    loRequestXMLDocument.SelectSingleNode("/TXLife/UserAuthRequest/VendorApp/AppVer").InnerText = "3.5"

                    ' Whatever transaction type the stored fragment carried is replaced with these
                    ' fixed values before sending.
                    loRequestXMLDocument.SelectSingleNode("/TXLife/TXLifeRequest/TransType").Attributes("tc").Value = "55102"
                    loRequestXMLDocument.SelectSingleNode("/TXLife/TXLifeRequest/TransType").InnerText = "Facultative Request for Status"
                    ' Date and time are stamped in UTC, unlike the local-time stamp SendExtranet
                    ' writes into its error document.
                    loRequestXMLDocument.SelectSingleNode("/TXLife/TXLifeRequest/TransExeDate").InnerText = Format(Now.ToUniversalTime(), "yyyy-MM-dd")
                    loRequestXMLDocument.SelectSingleNode("/TXLife/TXLifeRequest/TransExeTime").InnerText = Format(Now.ToUniversalTime(), "HH:mm:ss")

                    ' Send the request and load the response
                    loResponseXMLDocument = New XmlDocument
                    ' SendExtranet turns any transport failure into an ExtranetError document, so
                    ' LoadXml receives either the reinsurer's reply or that error XML. A non-XML
                    ' reply makes LoadXml throw, and the row becomes Failed. All six HTTPS
                    ' transport attributes must exist because .Value on a missing attribute
                    ' throws. An empty PROXYIP leaves the proxy unset.
                    loResponseXMLDocument.LoadXml(SendExtranet(loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EXTRANET']/HTTPS").InnerText, _
                                 loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EXTRANET']/HTTPS/@UNAME").Value, _
                                 loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EXTRANET']/HTTPS/@PASSWORD").Value, _
                                 loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EXTRANET']/HTTPS/@PROXYIP").Value, _
                                 loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EXTRANET']/HTTPS/@PROXYUSERNAME").Value, _
                                 loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EXTRANET']/HTTPS/@PROXYPASSWORD").Value, _
                                 loRequestXMLDocument.InnerXml))
                    ' The request document is not needed after sending; the response alone drives
                    ' the rest of the row.
                    loRequestXMLDocument = Nothing

                    ' Save the response to the queue
                    coDataAccess.Execute("UPDATE XMLResponseQueue SET ResponseXML = '" & loResponseXMLDocument.InnerXml.Replace("'", "''") & "' WHERE ID = " & loRow("ID") & " AND ContactID = " & loRow("ContactID"))

                    ' Branches on the root element name after trimming and upper-casing. For
                    ' example, a root of "ExtranetError" becomes "EXTRANETERROR", which schedules
                    ' a retry, while a reinsurer critical error or any unknown root fails the row
                    ' at once.
                    Select Case loResponseXMLDocument.DocumentElement.Name.Trim().ToUpper()
                        Case "TXLIFE"
                            ' ProcessResponseXML sets the final queue status itself, through
                            ' ResponseSuccess or ResponseError.
                            ProcessResponseXML(CStr(loRow("ID")), CStr(loRow("ContactID")), loResponseXMLDocument)
                        ' Connection or HTTP problems are treated as temporary: Pending lets
                        ' ResponseError reschedule until the retry limit is reached.
                        Case "EXTRANETERROR"
                            ' Indicate a pending error
                            ResponseError(CStr(loRow("ID")), CStr(loRow("ContactID")), "Unable to connect to reinsurer.", "Pending")
                        ' A critical error from the reinsurer is treated as final, so no retry is
                        ' scheduled.
                        Case "TXRESPONSECRITICALERROR"
                            ' Indicate a failed error
                            ResponseError(CStr(loRow("ID")), CStr(loRow("ContactID")), "Error received from reinsurer.", "Failed")
                        Case Else
                            ' Indicate a failed error
                            ResponseError(CStr(loRow("ID")), CStr(loRow("ContactID")), "Invalid response received from reinsurer.", "Failed")
                    End Select

                Catch loException As Exception

                    ' Indicate a failure response error
                    ResponseError(CStr(loRow("ID")), CStr(loRow("ContactID")), loException.Message, "Failed")

                End Try

            Next

            ' Close database connection
            coDataAccess.Close()

            ' References are cleared only on the success path; the catch below just logs and
            ' closes.
            loReinsurerNode = Nothing
            loXMLDocument = Nothing
            loRow = Nothing
        Catch loException As Exception

            ' The full exception text, including the stack trace, goes to the event log; no queue
            ' row is updated from here.
            coUtility.WriteToEventLog("Process error:" & ControlChars.CrLf & ControlChars.CrLf & loException.ToString(), EventLogEntryType.Error)
            coDataAccess.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Runs two lookups on the open connection: the case's Request rows give a ReinsurerID, and
    ''' that ID gives the Reinsurer name. If either query returns no rows, Rows(0) throws; inside
    ''' Process that marks the queue row Failed. When a case has several reinsurers, the first row
    ''' returned is used.
    ''' </summary>
    Private Function GetReinsurerName(ByVal psCaseID As String) As String

        Dim loDataTable As DataTable
        Dim lsReinsurerID As String

        ' Use the first row
        loDataTable = coDataAccess.Execute("SELECT DISTINCT R.ReinsurerID FROM Request R WHERE R.CaseID = " & psCaseID).Tables(0)

        ' Taken as text so it can be concatenated unquoted into the next query.
        lsReinsurerID = CStr(loDataTable.Rows(0).Item("ReinsurerID"))
        loDataTable.Dispose()

        loDataTable = coDataAccess.Execute("SELECT DISTINCT R.Name FROM Reinsurer R WHERE R.ReinsurerID = " & lsReinsurerID).Tables(0)

        GetReinsurerName = CStr(loDataTable.Rows(0).Item("Name"))
        loDataTable.Dispose()

    End Function

    ''' <summary>
    ''' Builds a multipart/form-data body with one part carrying the request XML and posts it with
    ''' Basic authentication and an optional proxy. The reply body is returned as text. Any
    ''' exception inside, including the WebException that HttpWebRequest raises for an error HTTP
    ''' status, is converted into an ExtranetError XML string rather than rethrown. Process relies
    ''' on that conversion to route transport failures to a Pending retry.
    ''' </summary>
    Private Function SendExtranet(ByVal psSiteAddress As String, _
                                  ByVal psUsername As String, _
                                  ByVal psPassword As String, _
                                  ByVal psProxyAddress As String, _
                                  ByVal psProxyUsername As String, _
                                  ByVal psProxyPassword As String, _
                                  ByVal psRequestXML As String) As String

        Dim loRequest As HttpWebRequest
        Dim loResponse As HttpWebResponse
        ' Each entry is a four-slot array of prefix, body, suffix and character length; late
        ' binding reads these slots later.
        Dim loRequestArray() As Object
        Dim loBuffer() As Object
        Dim liCount As Integer
        Dim loASCIIEncoding As Text.ASCIIEncoding
        Dim loRequestStream As IO.Stream
        Dim loReader As IO.StreamReader
        Dim lsLine As String
        Dim loWebProxy As System.Net.WebProxy
        Dim loException As Exception
        Dim lsXML As String
        Dim ldNow As Date
        Dim ContentLength As Long

        Try

            ' liCount is 0 here, so the form field below is named "file1".
            liCount = 0

            ' Two parts: the request XML, then the closing boundary.
            ReDim loRequestArray(1)
            ReDim loBuffer(3)

            ' Boundary line, then part headers, then a blank line that ends the headers. The
            ' filename parameter carries the whole request XML text.
            loBuffer(0) = "--FACResponseRequest" & ControlChars.CrLf & _
                          "Content-Disposition: form-data; name=""file" & (liCount + 1).ToString & """; filename=""" & psRequestXML & """" & ControlChars.CrLf & _
                          "Content-Type: application/octet-stream" & ControlChars.CrLf & _
                          ControlChars.CrLf
            loBuffer(1) = psRequestXML
            loBuffer(2) = ControlChars.CrLf
            ' The length is a character count. It equals the byte count written below only because
            ' ASCII encoding writes one byte per character for ASCII text.
            loBuffer(3) = loBuffer(0).Length + psRequestXML.Length + loBuffer(2).Length

            ' Add buffer to request array
            loRequestArray(0) = loBuffer.Clone

            ' Add final buffer
            loBuffer(0) = "--FACResponseRequest--"
            loBuffer(1) = ""
            loBuffer(2) = ControlChars.CrLf
            ' Worked length: 22 characters for the closing boundary, plus 0, plus 2 for CrLf,
            ' gives 24.
            loBuffer(3) = loBuffer(0).Length + loBuffer(1).Length + loBuffer(2).Length

            loRequestArray(1) = loBuffer.Clone

            ' Calculate the length of the content that is to be sent
            ContentLength = Nothing
            For liCount = 0 To loRequestArray.Length - 1

                ' Adds each part's slot 3 through late binding, giving the exact number of bytes
                ' the write loop will send.
                ContentLength = ContentLength + loRequestArray(liCount)(3)

            Next

            ' Create the request
            loRequest = CType(WebRequest.Create(psSiteAddress), HttpWebRequest)
            loRequest.Method = "POST"
            loRequest.ContentType = "multipart/form-data; boundary=FACResponseRequest"
            ' Basic credentials are built by hand as base64 of the ASCII text "user:password".
            loRequest.Headers.Add("Authorization: Basic " + ToBase64String(Encoding.ASCII.GetBytes(psUsername & ":" & psPassword)))
            ' 3600000 ms is one hour.
            loRequest.Timeout = 3600000
            ' Because buffering is switched off, ContentLength has to be set before the stream is
            ' opened. The bytes written must match it exactly, or closing the stream or reading
            ' the response fails.
            loRequest.ContentLength = ContentLength
            loRequest.AllowWriteStreamBuffering = False

            ' Set up proxy
            If psProxyAddress.Length > 0 Then

                loWebProxy = New System.Net.WebProxy
                ' CleanProxyAddress adds a scheme so that System.Uri accepts a bare host and port.
                loWebProxy.Address = New System.Uri(CleanProxyAddress(psProxyAddress))
                ' Proxy credentials are applied even when both are empty strings.
                loWebProxy.Credentials = New System.Net.NetworkCredential(psProxyUsername, psProxyPassword)
                loRequest.Proxy = loWebProxy

            End If

            ' Opening the request stream starts the connection, so DNS, proxy and TLS failures
            ' surface here and land in the catch.
            loRequestStream = loRequest.GetRequestStream
            loASCIIEncoding = New Text.ASCIIEncoding
            For liCount = 0 To loRequestArray.Length - 1

                ' Each part is written as prefix, body and suffix in ASCII. Every string is
                ' encoded twice: once for the bytes and once for the count.
                loRequestStream.Write(loASCIIEncoding.GetBytes(loRequestArray(liCount)(0)), 0, loASCIIEncoding.GetBytes(loRequestArray(liCount)(0)).Length)
                loRequestStream.Write(loASCIIEncoding.GetBytes(loRequestArray(liCount)(1)), 0, loASCIIEncoding.GetBytes(loRequestArray(liCount)(1)).Length)
                loRequestStream.Write(loASCIIEncoding.GetBytes(loRequestArray(liCount)(2)), 0, loASCIIEncoding.GetBytes(loRequestArray(liCount)(2)).Length)

            Next
            ' Closing the stream finishes the upload; GetResponse below only waits for the reply.
            loRequestStream.Close()

            ' Get the HttpWebResponse object.
            ' This is where the web request is sent and the HTTP web response is received.
            loResponse = CType(loRequest.GetResponse, HttpWebResponse)

            ' Get the response stream associated with the response. 
            ' Pipes the response text stream of data into the StreamReader
            loReader = New StreamReader(loResponse.GetResponseStream(), System.Text.Encoding.UTF8)

            ' Read the XML from the web response
            lsLine = loReader.ReadToEnd()
            ' Closing the reader also closes the underlying response stream.
            loReader.Close()

            ' Return the XML from the web response
            Return lsLine

        Catch loException

            ' Get current time
            ldNow = Now()

            ' Build the extranet error XML
            lsXML = ""
            ' The timestamp uses local time, with zero-padded fields such as 2024-03-05 and
            ' 09:07:03.
            lsXML = lsXML & "<?xml version=""1.0"" ?>" & ControlChars.CrLf
            ' Process recognises this root name and treats it as a retryable connection failure.
            lsXML = lsXML & "<ExtranetError>" & ControlChars.CrLf
            lsXML = lsXML & vbTab & "<TransExeDate>" & ldNow.Year.ToString & "-" & ldNow.Month.ToString.PadLeft(2, "0"c) & "-" & ldNow.Day.ToString.PadLeft(2, "0"c) & "</TransExeDate>" & ControlChars.CrLf
            lsXML = lsXML & vbTab & "<TransExeTime>" & ldNow.Hour.ToString.PadLeft(2, "0"c) & ":" & ldNow.Minute.ToString.PadLeft(2, "0"c) & ":" & ldNow.Second.ToString.PadLeft(2, "0"c) & "</TransExeTime>" & ControlChars.CrLf
            ' The exception text is escaped so that characters such as < or & cannot break the
            ' XML.
            lsXML = lsXML & vbTab & "<TransExeType tc=""0"">" & Security.SecurityElement.Escape(loException.ToString()) & "</TransExeType>" & ControlChars.CrLf
            lsXML = lsXML & "</ExtranetError>" & ControlChars.CrLf

            ' Get response
            Return lsXML

        End Try

    End Function

    Private Function CleanProxyAddress(ByVal psAddress As String) As String

        ' Specify the default
        CleanProxyAddress = psAddress

        ' Prefix the address specified with "http://" if not already prefixed
        If Not (psAddress.ToLower.StartsWith("http://") Or _
            psAddress.ToLower.StartsWith("https://")) Then _
            CleanProxyAddress = "http://" & psAddress

    End Function

    ''' <summary>
    ''' Normalises numeric text for SQL using invariant rules. For example, " 150.50 " becomes
    ''' "150.50", "05" becomes "5", and "1e3" becomes "1000". An empty value or thousands
    ''' separators, as in "1,000", raise a FormatException that propagates to the caller's catch.
    ''' </summary>
    Private Function ToSQLNumber(ByVal psValue As String) As String

        ' Format a numeric value received as text as an invariant SQL numeric literal
        Return Decimal.Parse(psValue.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Adds the configured Interval in milliseconds to the current time, then moves the result into
    ''' the working window. The window runs from the StartTime hour to the StopTime hour, Monday to
    ''' Friday. Both settings are whole hours padded to two digits, so 8 becomes "08:00:00". Dates
    ''' are formatted month first and parsed with the invariant culture, which reads that order.
    ''' </summary>
    Private Function GetNextRequestDate() As Date

        Dim ldNow As Date
        Dim ldNext As Date
        Dim ldStart As Date
        Dim ldStop As Date

        ' Specify the current date and time
        ldNow = Now()

        ' Specify the next scheduled time
        ldNext = ldNow.AddMilliseconds(coConfiguration.Interval)

        ' Specify the start and stop times of the processing interval
        ldStart = Date.Parse(Format(ldNext, "MM-dd-yyyy") & " " & coConfiguration.StartTime.ToString.PadLeft(2, "0"c) & ":00:00", CultureInfo.InvariantCulture)
        ' The stop time is exclusive only in the sense that a time exactly equal to it is kept,
        ' since the tests below use strict comparisons.
        ldStop = Date.Parse(Format(ldNext, "MM-dd-yyyy") & " " & coConfiguration.StopTime.ToString.PadLeft(2, "0"c) & ":00:00", CultureInfo.InvariantCulture)

        ' If the next date and time are out of the processing interval...
        Select Case ldNext.DayOfWeek
            ' Example: with StopTime 17 and an Interval of one hour, a call on Friday at 17:30
            ' gives 18:30. That is after 17:00, so the result moves three days on to Monday at
            ' StartTime.
            Case DayOfWeek.Friday
                ' If the next service time is before the start time, use the start time today
                If ldNext < ldStart Then
                    ' Specify the start time
                    ldNext = Date.Parse(Format(ldNext, "MM-dd-yyyy") & " " & coConfiguration.StartTime.ToString.PadLeft(2, "0"c) & ":00:00", CultureInfo.InvariantCulture)
                ElseIf ldNext > ldStop Then
                    ' The next service time is after the stop time, use the start time on the next working day
                    ldNext = Date.Parse(Format(ldNext.AddDays(3), "MM-dd-yyyy") & " " & coConfiguration.StartTime.ToString.PadLeft(2, "0"c) & ":00:00", CultureInfo.InvariantCulture)
                End If

            ' Any Saturday time moves two days on to Monday at StartTime.
            Case DayOfWeek.Saturday
                ' Requests will not be processed on weekends
                ldNext = Date.Parse(Format(ldNext.AddDays(2), "MM-dd-yyyy") & " " & coConfiguration.StartTime.ToString.PadLeft(2, "0"c) & ":00:00", CultureInfo.InvariantCulture)

            ' Any Sunday time moves one day on to Monday at StartTime.
            Case DayOfWeek.Sunday
                ' Requests will not be processed on weekends
                ldNext = Date.Parse(Format(ldNext.AddDays(1), "MM-dd-yyyy") & " " & coConfiguration.StartTime.ToString.PadLeft(2, "0"c) & ":00:00", CultureInfo.InvariantCulture)

            ' Monday to Thursday: a time after stop moves to the next day's start, so a late
            ' Thursday time becomes Friday at StartTime.
            Case Else
                ' If the next service time is before the start time, use the start time today
                If ldNext < ldStart Then
                    ' Specify the start time
                    ldNext = Date.Parse(Format(ldNext, "MM-dd-yyyy") & " " & coConfiguration.StartTime.ToString.PadLeft(2, "0"c) & ":00:00", CultureInfo.InvariantCulture)
                ElseIf ldNext > ldStop Then
                    ' Specify the start time on the next day
                    ldNext = Date.Parse(Format(ldNext.AddDays(1), "MM-dd-yyyy") & " " & coConfiguration.StartTime.ToString.PadLeft(2, "0"c) & ":00:00", CultureInfo.InvariantCulture)
                End If

        End Select

        ' Specify next date
        GetNextRequestDate = ldNext

    End Function

    ''' <summary>
    ''' Marks the start of an attempt. It clears the previous error text, stamps TimeStart with the
    ''' current time and nulls TimeStop so a later outcome can set it.
    ''' </summary>
    Private Sub ResponseStart(ByVal psCaseID As String, ByVal psContactID As String)

        ' Update the queue table to show that the request is being attempted
        coDataAccess.Execute("UPDATE XMLResponseQueue " & _
                             "SET ErrorMessage = '', " & _
                             "TimeStart = " & coUtility.SQLDate(Now()) & ", " & _
                             "TimeStop = NULL " & _
                             "WHERE ID = " & psCaseID & " AND ContactID = " & psContactID)

    End Sub

    ''' <summary>
    ''' ErrorMessage is set to 'Success' as well, so the column also holds the outcome of the last
    ''' attempt.
    ''' </summary>
    Private Sub ResponseSuccess(ByVal psCaseID As String, ByVal psContactID As String)

        ' Update the queue table to show that the request was a success
        coDataAccess.Execute("UPDATE XMLResponseQueue " & _
                             "SET ErrorMessage = 'Success', " & _
                             "ResponseStatus = 'Received', " & _
                             "TimeStop = " & coUtility.SQLDate(Now()) & " " & _
                             "WHERE ID = " & psCaseID & " AND ContactID = " & psContactID)

    End Sub

    ''' <summary>
    ''' Only the "Pending" status is subject to the retry limit; any other status is written
    ''' directly as final. Pending reads the stored Retry count. Example with Retries = 3: a stored
    ''' Retry of 2 gives 3 &gt; 3, which is false, so the row is rescheduled as "Retry 3 of 3". A
    ''' stored Retry of 3 gives 4 &gt; 3, so the row is marked Failed.
    ''' </summary>
    Private Sub ResponseError(ByVal psCaseID As String, ByVal psContactID As String, ByVal psErrorDescription As String, Optional ByVal psStatus As String = "Pending")

        Dim loDataTable As DataTable

        ' The comparison is case-sensitive, so only the exact text "Pending" triggers the retry
        ' logic.
        If psStatus = "Pending" Then

            ' Find out how many retries have taken place
            loDataTable = coDataAccess.Execute("SELECT Retry FROM XMLResponseQueue WHERE ID = " & psCaseID & " AND ContactID = " & psContactID).Tables(0)
            ' The late-bound addition works on the column value as returned by the query. Rows(0)
            ' throws if the queue row no longer exists.
            If (loDataTable.Rows(0).Item("Retry") + 1) > coConfiguration.Retries Then

                ' Take away the record from the queue and report as failed
                coDataAccess.Execute("UPDATE XMLResponseQueue " & _
                                     "SET ResponseStatus = 'Failed', " & _
                                     "TimeStop = " & coUtility.SQLDate(Now()) & ", " & _
                                     "ErrorMessage = '" & psErrorDescription.Trim().Replace("'", "''") & "' " & _
                                     "WHERE ID = " & psCaseID & " AND ContactID = " & psContactID)

            Else

                ' Increment the retry by one and reset time to try again later
                coDataAccess.Execute("UPDATE XMLResponseQueue " & _
                                     "SET Retry = (Retry + 1), " & _
                                     "ResponseStatus = '" & psStatus & "', " & _
                                     "TimeStart = " & coUtility.SQLDate(GetNextRequestDate()) & ", " & _
                                     "TimeStop = " & coUtility.SQLDate(Now()) & ", " & _
                                     "ErrorMessage = '" & psErrorDescription.Trim().Replace("'", "''") & " - Retry " & CStr(Retry + 1) & " of " & CStr(coConfiguration.Retries) & "' " & _
                                     "WHERE ID = " & psCaseID & " AND ContactID = " & psContactID)

            End If

            ' The table is disposed only on the Pending path, the only path that creates it.
            loDataTable.Dispose()

        Else

            ' Failed and other final statuses keep the current Retry count and do not set a new
            ' TimeStart.
            coDataAccess.Execute("UPDATE XMLResponseQueue " & _
                                 "SET ResponseStatus = '" & psStatus & "', " & _
                                 "TimeStop = " & coUtility.SQLDate(Now()) & ", " & _
                                 "ErrorMessage = '" & psErrorDescription.Trim().Replace("'", "''") & "' " & _
                                 "WHERE ID = " & psCaseID & " AND ContactID = " & psContactID)

        End If

    End Sub

    ''' <summary>
    ''' Validates the transaction result, then walks every Coverage element. For each one it locates
    ''' or creates the matching benefit, request and response rows, then writes status, amounts,
    ''' rating and flat extras into Response. lbComplete records which coverages were fully written.
    ''' All complete gives success; any early exit leaves a message and reschedules through Pending.
    ''' Unlike Process, an exception here ends as Pending, so parsing or database failures are
    ''' retried.
    ''' </summary>
    Private Sub ProcessResponseXML(ByVal psCaseID As String, ByVal psContactID As String, ByVal poResponseXML As XmlDocument)

        Dim liCount As Integer
        Dim lbComplete() As Boolean
        Dim lbReinsuranceRequestComplete As Boolean
        Dim loCoverageElement As XmlElement
        Dim loReinsurer As XmlElement
        Dim loDataTable As DataTable
        Dim loSecondaryDataTable As DataTable

        Dim lsApplicantID As String
        Dim lsCedingCaseBenefitID As String
        Dim lsCurrentAmt As String
        Dim lsCoverageKey As String
        Dim lsCoverageName As String
        Dim lsApprovedAmt As String
        Dim lsPermTableRating As String
        Dim lsFlatExtraPT As String
        Dim lsFlatExtraYears As String
        Dim lsFlatAmt As String
        Dim lsFirstName As String
        Dim lsSurName As String
        Dim lsTINDIN As String
        Dim lsFullName As String
        Dim lsReinsurerCoverageStatus As String
        Dim lsReinsurerStatusCode As String
        Dim lsReinsurerRoleName As String
        Dim lsReinsurerComments As String
        Dim lsMessage As String
        Dim lsLifeParticipantKey As String
        Dim lsPartyKey As String
        Dim lsPolicyNumber As String
        Dim ldAsOfDateTime As DateTime
        Dim lsReinsurerRoleCode As String
        Dim lsTransType As String
        Dim lsRequestID As String
        Dim lsReinsuranceAmt As String
        Dim ldRequestDate As Date
        Dim lsPermTableRateID As String
        Dim lsReinsurerID As String
        Dim lsStatusCode As String
        Dim ldResponseDateTime As Date
        Dim lsTransRefGUID As String
        Dim lsReinsurerName As String
        Dim lsTransResult As String
        Dim loStatusNames As Collection
        Dim lsFactor As String


        Try

            ' Map of reinsurer coverage status codes to status names
            loStatusNames = New Collection()
            ' Keyed by the tc code string. Looking up a code that is not a key throws, so the code
            ' check further down must run before any lookup.
            loStatusNames.Add("Not Taken", "7")
            loStatusNames.Add("Processing", "22")
            loStatusNames.Add("Approved", "24")
            loStatusNames.Add("Declined", "35")

            lsMessage = ""

            ' The response must echo UserAuthRequest and carry TransRefGUID and TransType with a
            ' tc attribute; a missing node throws and sends the row to Pending.
            lsReinsurerName = poResponseXML.SelectSingleNode("/TXLife/UserAuthRequest/VendorApp/VendorName").InnerText
            lsTransRefGUID = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/TransRefGUID").InnerText
            lsTransType = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/TransType").InnerText
            lsTransResult = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/TransType/@tc").Value


            ' A tc of "0" or a blank tc means the reinsurer did not process the transaction. The
            ' TransType text becomes the error message, the queue row is Failed, and every
            ' Response row of the case is marked Received.
            If lsTransResult.Trim() = "0" Or lsTransResult.Trim() = "" Then
                ResponseError(psCaseID, psContactID, lsTransType, "Failed")
                coDataAccess.Execute("UPDATE Response SET StatusCode = 'Received' Where CaseID = " & psCaseID)
                Exit Sub
            End If

            ' PolNumber is required; without it the lookup throws before any coverage is
            ' processed.
            lsPolicyNumber = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/OLife/Holding/Policy/PolNumber").InnerText
            ' get the as of date and time:
            ldAsOfDateTime = CDate(poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/OLife/Holding/Policy/AsOfDate").InnerText & " " & poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/OLife/Holding/Policy/AsOfTime").InnerText)

            ' The time coming back is in GMT, convert it to local time
            ldAsOfDateTime = ldAsOfDateTime.ToLocalTime

            ' Setup an array to hold the status of each coverage on the reinsurer's response
            ReDim lbComplete(poResponseXML.SelectNodes("/TXLife/TXLifeResponse/OLife/Holding/Policy/Life/Coverage").Count - 1)

            ' Assume that each coverage is not complete
            For liCount = 0 To lbComplete.Length - 1
                ' One flag per Coverage element. Zero coverages make the array empty, which the
                ' final check treats as complete.
                lbComplete(liCount) = False
            Next

            ' liCount becomes the index into lbComplete. It advances once per coverage handled,
            ' including on the early-exit paths, which do not set the flag.
            liCount = 0

            ' CoverageKey, CurrentAmt, ReinsuredAmt and CoverageName are required children; if any
            ' is missing, the response ends as Pending.
            For Each loCoverageElement In poResponseXML.SelectNodes("/TXLife/TXLifeResponse/OLife/Holding/Policy/Life/Coverage")

                lsCoverageKey = loCoverageElement.SelectSingleNode("CoverageKey").InnerText
                lsCurrentAmt = loCoverageElement.SelectSingleNode("CurrentAmt").InnerText
                lsReinsuranceAmt = loCoverageElement.SelectSingleNode("ReinsuredAmt").InnerText
                lsCoverageName = loCoverageElement.SelectSingleNode("CoverageName").InnerText

                ' Picks the LifeParticipant whose role tc is '1'. If none exists, loReinsurer is
                ' Nothing and the next line throws.
                loReinsurer = CType(loCoverageElement.SelectSingleNode("LifeParticipant[LifeParticipantRoleCode/@tc='1']"), XmlElement)

                lsLifeParticipantKey = loReinsurer.SelectSingleNode("@PartyID").Value
                ' Person details come from the Party whose id equals the participant's PartyID.
                ' All five of these Party children must exist.
                lsPartyKey = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/OLife/Holding/Policy/Party[@id='" & lsLifeParticipantKey & "']/PartyKey").InnerText
                lsFirstName = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/OLife/Holding/Policy/Party[@id='" & lsLifeParticipantKey & "']/Person/FirstName").InnerText
                lsSurName = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/OLife/Holding/Policy/Party[@id='" & lsLifeParticipantKey & "']/Person/LastName").InnerText
                lsTINDIN = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/OLife/Holding/Policy/Party[@id='" & lsLifeParticipantKey & "']/GovtID").InnerText
                lsFullName = poResponseXML.SelectSingleNode("/TXLife/TXLifeResponse/OLife/Holding/Policy/Party[@id='" & lsLifeParticipantKey & "']/FullName").InnerText

                lsReinsurerRoleName = loReinsurer.SelectSingleNode("LifeParticipantRoleCode").InnerText
                lsReinsurerRoleCode = loReinsurer.SelectSingleNode("LifeParticipantRoleCode/@tc").Value
                lsReinsurerCoverageStatus = loReinsurer.SelectSingleNode("LifeCovStatus/@tc").Value

                lsApprovedAmt = loReinsurer.SelectSingleNode("ApprovedAmt").InnerText
                lsReinsurerComments = loReinsurer.SelectSingleNode("ReinsurerComments").InnerText
                lsPermTableRating = loReinsurer.SelectSingleNode("PermTableRating").InnerText
                ' The Percent attribute is required even when no rating is intended; when
                ' PermTableRating text is blank, its value is used as the description.
                lsFactor = loReinsurer.SelectSingleNode("PermTableRating/@Percent").Value

                If lsPermTableRating.Trim() = "" Then
                    lsPermTableRating = lsFactor
                End If

                ' FlatExtra is optional, but when FlatExtraPT is present, FlatExtraYears and
                ' FlatAmount must be present too.
                If Not loReinsurer.SelectSingleNode("FlatExtra/FlatExtraPT") Is Nothing Then
                    lsFlatExtraPT = loReinsurer.SelectSingleNode("FlatExtra/FlatExtraPT").InnerText
                    lsFlatExtraYears = loReinsurer.SelectSingleNode("FlatExtra/FlatExtraYears").InnerText
                    lsFlatAmt = loReinsurer.SelectSingleNode("FlatExtra/FlatAmount").InnerText
                Else
                    ' Empty values mean the flat extra update further down is skipped.
                    lsFlatExtraPT = ""
                    lsFlatExtraYears = ""
                    lsFlatAmt = ""
                End If

                ' Check the coverage status code before moving on
                Select Case lsReinsurerCoverageStatus.Trim()

                    ' Only these four codes pass the check; any other code stops processing of
                    ' this and all later coverages.
                    Case "7", "22", "24", "35"

                        '7 is not taken
                        '22 is processing
                        '24 is approved
                        '35 is declined

                    Case Else
                        lsMessage = "Invalid status received for one or more benefits."
                        ' The index is advanced without setting the flag, so the final check finds
                        ' an incomplete coverage and reschedules.
                        liCount = liCount + 1
                        Exit For
                End Select

                ' A Rate row is needed unless the status is Processing or Percent is empty. Rates
                ' are matched on Factor alone, and a missing one is inserted and then re-read for
                ' its generated RateID. Example: Percent "150" with no matching Rate is inserted
                ' as Factor 150, with PermTableRating (or "150" when that is blank) as TableDesc.
                If Not loStatusNames(lsReinsurerCoverageStatus) = "Processing" And Not lsFactor = "" Then
                    'lookup through the list of table ratings and add one if necessary:
                    'search first:
                    loDataTable = coDataAccess.Execute("SELECT * FROM Rate WHERE Factor = " & ToSQLNumber(lsFactor)).Tables(0)

                    ' When a row matches, its RateID is used whatever its TableDesc says.
                    If loDataTable.Rows.Count > 0 Then
                        'we found the rating in the data table
                    Else
                        'we didn't find it, add the rating to the list of ratings
                        loDataTable.Dispose()

                        coDataAccess.Execute("INSERT INTO Rate (Factor, TableDesc) VALUES (" & ToSQLNumber(lsFactor) & ", '" & lsPermTableRating.Replace("'", "''") & "')")
                        'now select back the rate ID
                        loDataTable = coDataAccess.Execute("SELECT * FROM Rate WHERE Factor = " & ToSQLNumber(lsFactor) & " AND TableDesc = '" & lsPermTableRating.Replace("'", "''") & "'").Tables(0)
                    End If
                    ' Both branches leave loDataTable holding a row with RateID, so Rows(0) is
                    ' safe here unless the insert failed silently.
                    lsPermTableRateID = CStr(loDataTable.Rows(0).Item("RateID"))
                Else
                    ' The literal text Null is spliced unquoted into SQL, writing a database NULL.
                    ' It is also the marker tested when deciding whether to update FinalRateID.
                    lsPermTableRateID = "Null"
                End If

                ' Map the coverage key to the benefit reference
                If lsCoverageKey = "01" Or lsCoverageKey = "1" Then
                    ' Maps reinsurer coverage keys 1, 2 and 3, with or without a leading zero, to
                    ' benefit IDs 4, 6 and 7. Any other key passes through unchanged.
                    lsCoverageKey = "4"
                ElseIf lsCoverageKey = "02" Or lsCoverageKey = "2" Then
                    lsCoverageKey = "6"
                ElseIf lsCoverageKey = "03" Or lsCoverageKey = "3" Then
                    lsCoverageKey = "7"
                End If

                ' Normalises the key. For example, an unmapped "05" becomes "5", and a non-numeric
                ' key throws and sends the row to Pending.
                lsCoverageKey = ToSQLNumber(lsCoverageKey)

                ' Search for the request of this benefit on the case
                loDataTable = coDataAccess.Execute("SELECT Request.RequestID, BenefitRef.BenefitID, Request.CaseID, Request.ContactID FROM BenefitRef, Request, CedingCaseBenefit WHERE Request.CedingCaseBenefitID = CedingCaseBenefit.CedingCaseBenefitID AND BenefitRef.BenefitID = CedingCaseBenefit.BenefitRefID AND BenefitRef.BenefitID = " & lsCoverageKey & " AND Request.CaseID = " & psCaseID & " AND Request.ContactID = " & psContactID).Tables(0)

                ' No Request matched this benefit on the case and contact, so the code builds the
                ' chain CedingCaseBenefit, then Request, then Response, re-reading each new row to
                ' get its generated ID.
                If loDataTable.Rows.Count <= 0 Then

                    loDataTable.Dispose()

                    ' The benefit is not on the case yet, find the applicant by name
                    If coConfiguration.DatabaseConnectionString.Trim().ToUpper().IndexOf("MSDAORA") = -1 And coConfiguration.DatabaseConnectionString.Trim().ToUpper().IndexOf("SQLOLEDB") = -1 Then
                        ' With neither MSDAORA nor SQLOLEDB in the connection string, names are
                        ' compared exactly as received.
                        loDataTable = coDataAccess.Execute("SELECT ApplicantID FROM Applicant WHERE CaseID = " & psCaseID & " AND FirstName = '" & lsFirstName.Replace("'", "''") & "' AND Surname = '" & lsSurName.Replace("'", "''") & "'").Tables(0)
                    Else

                        ' For those two providers, trimmed upper-case names are compared against
                        ' UPPER() of the columns, which makes the match case-insensitive.
                        loDataTable = coDataAccess.Execute("SELECT ApplicantID FROM Applicant WHERE CaseID = " & psCaseID & " AND UPPER(FirstName) = '" & lsFirstName.ToUpper().Trim().Replace("'", "''") & "' AND UPPER(Surname) = '" & lsSurName.ToUpper().Trim().Replace("'", "''") & "'").Tables(0)
                    End If

                    ' The first applicant whose name matches is used. If none matches, Rows(0)
                    ' throws and the response is retried.
                    lsApplicantID = CStr(loDataTable.Rows(0).Item("ApplicantID"))
                    loDataTable.Dispose()

                    ' UserDefNumber 0 and empty UserDefText are written so the re-select below can
                    ' find this row among the case's benefits.
                    coDataAccess.Execute("INSERT INTO CedingCaseBenefit (CaseID, ApplicantID, BenefitRefID, CedingCoRateID, ReinsuranceAmt, UserDefText, UserDefNumber)" & _
                    " VALUES (" & psCaseID & ", " & lsApplicantID & ", " & lsCoverageKey & ", " & lsPermTableRateID & ", " & ToSQLNumber(lsReinsuranceAmt) & ", '', 0)")

                    ' When an identical benefit already exists, the first row returned is used.
                    loDataTable = coDataAccess.Execute("SELECT CedingCaseBenefitID FROM CedingCaseBenefit WHERE CaseID = " & psCaseID & " AND ApplicantID = " & lsApplicantID & " AND BenefitRefID = " & lsCoverageKey & " AND ReinsuranceAmt = " & ToSQLNumber(lsReinsuranceAmt) & " AND UserDefNumber = 0").Tables(0)
                    lsCedingCaseBenefitID = CStr(loDataTable.Rows(0).Item("CedingCaseBenefitID"))
                    loDataTable.Dispose()

                    ' Create the request record to obtain the request ID

                    'Retrieve the reinsurer
                    loDataTable = coDataAccess.Execute("SELECT DISTINCT ReinsurerID, StatusCode FROM Request WHERE CaseID = " & psCaseID & " AND ContactID = " & psContactID).Tables(0)
                    ' The new Request copies ReinsurerID and StatusCode from the first existing
                    ' Request row for the case and contact.
                    lsReinsurerID = CStr(loDataTable.Rows(0).Item("ReinsurerID"))
                    lsStatusCode = CStr(loDataTable.Rows(0).Item("StatusCode"))
                    loDataTable.Dispose()

                    ' The timestamp is captured once so the insert and the re-select below compare
                    ' the same SQLDate text.
                    ldRequestDate = Now()

                    coDataAccess.Execute("INSERT INTO Request (CedingCaseBenefitID, CaseID, ReinsurerID, ContactID, RequestDate, StatusCode)" & _
                    " VALUES (" & lsCedingCaseBenefitID & ", " & psCaseID & ", " & lsReinsurerID & ", " & psContactID & ", " & coUtility.SQLDate(ldRequestDate) & ", '" & lsStatusCode & "')")

                    ' Finds the new RequestID by matching every inserted value, including the
                    ' request date.
                    loDataTable = coDataAccess.Execute("SELECT RequestID FROM Request WHERE CedingCaseBenefitID = " & lsCedingCaseBenefitID & " AND CaseID = " & psCaseID & " AND ReinsurerID = " & lsReinsurerID & " AND ContactID = " & psContactID & " AND RequestDate = " & coUtility.SQLDate(ldRequestDate) & " AND StatusCode = '" & lsStatusCode & "'").Tables(0)
                    lsRequestID = CStr(loDataTable.Rows(0).Item("RequestID"))
                    loDataTable.Dispose()

                    ' Gives the new request a Response row so the UPDATEs below, keyed on
                    ' RequestID and CaseID, have a target.
                    coDataAccess.Execute("INSERT INTO Response (RequestID, CaseID)" & _
                    " VALUES (" & lsRequestID & ", " & psCaseID & ")")

                    ' These are reset so values from one coverage cannot leak into the next
                    ' coverage's inserts.
                    ldRequestDate = Nothing
                    lsApplicantID = ""
                    lsCedingCaseBenefitID = ""
                    lsReinsurerID = ""
                    lsStatusCode = ""
                Else
                    ' The benefit already has a request, so its existing Response row is updated.
                    lsRequestID = CStr(loDataTable.Rows(0).Item("RequestID"))
                    loDataTable.Dispose()
                End If

                ' Get the reinsurer status code for the coverage status
                loDataTable = coDataAccess.Execute("SELECT ReinsurerStatusCode FROM ReinsurerStatusRef WHERE Name = '" & loStatusNames.Item(lsReinsurerCoverageStatus) & "'").Tables(0)

                ' The status name, such as "Approved", must exist in ReinsurerStatusRef. If it
                ' does not, processing stops with a message naming the missing value.
                If loDataTable.Rows.Count <= 0 Then
                    lsMessage = "Invalid reinsurer status value: '" & loStatusNames.Item(lsReinsurerCoverageStatus) & "' value may need to be added to the database."
                    liCount = liCount + 1
                    Exit For
                End If

                lsReinsurerStatusCode = CStr(loDataTable.Rows(0).Item("ReinsurerStatusCode"))

                ' The code is concatenated unquoted, so ReinsurerStatusCode must be numeric.
                coDataAccess.Execute("UPDATE Response SET ReinsurerStatusCode = " & lsReinsurerStatusCode & " WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID)

                loDataTable.Dispose()

                ' Flag that the reinsurance request received an update response
                If loStatusNames.Item(lsReinsurerCoverageStatus) = "Processing" Then
                    ' A Processing status marks the Response row Received and stops the loop
                    ' without flagging this coverage. The case therefore goes back to Pending and
                    ' is asked again later.
                    coDataAccess.Execute("UPDATE Response SET StatusCode = 'Received' Where RequestID = " & lsRequestID)
                    lsMessage = "Case returned with status 'Processing'."
                    liCount = liCount + 1
                    Exit For
                End If

                ' A blank ApprovedAmt leaves the stored amount as it was.
                If Not lsApprovedAmt.Trim() = "" Then
                    coDataAccess.Execute("UPDATE Response SET ApprovedReinsuranceAmt = " & ToSQLNumber(lsApprovedAmt) & " WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID)
                End If

                ' Blank comments leave the previous comment in place.
                If Not lsReinsurerComments.Trim() = "" Then
                    'comment field replaced on every re-response.
                    coDataAccess.Execute("UPDATE Response SET ReinsurerComments = '" & lsReinsurerComments.Replace("'", "''") & "' WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID)
                End If

                ' Runs only when a RateID was obtained. Each time, the current FinalRateID moves
                ' to InitialRateID. Example: Final 12 with a new rate 15 gives Initial 12 and
                ' Final 15.
                If Not lsPermTableRateID.Trim() = "" AndAlso Not lsPermTableRateID.Trim() = "Null" Then

                    ' This table also supplies the previous flat extra values further down, so it
                    ' is re-read there only when this branch is skipped.
                    loDataTable = coDataAccess.Execute("SELECT FinalRateID, FinalFlatExtraAmt, FinalFlatExtraCode, FinalFlatExtraTime FROM Response WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID).Tables(0)

                    ' Save the initial rating ID
                    If coUtility.CleanDBNull(loDataTable.Rows(0).Item("FinalRateID")) <> "" Then
                        coDataAccess.Execute("UPDATE Response SET InitialRateID = " & loDataTable.Rows(0).Item("FinalRateID") & ", FinalRateID = " & lsPermTableRateID & " WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID)
                    Else
                        coDataAccess.Execute("UPDATE Response SET FinalRateID = " & lsPermTableRateID & " WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID)
                    End If

                End If

                ' Save any flat extras the reinsurer may have set
                If Not lsFlatExtraPT.Trim() = "" Then

                    ' Get the flat extra code
                    loSecondaryDataTable = coDataAccess.Execute("SELECT FlatExtraCode FROM FlatExtraRef WHERE Abbreviation = '" & lsFlatExtraPT.Replace("'", "''") & "'").Tables(0)
                    ' An unknown abbreviation, or one with a null code, is stored as a database
                    ' NULL through the literal text Null.
                    If loSecondaryDataTable.Rows.Count <= 0 Then
                        lsFlatExtraPT = "Null"
                    Else
                        If coUtility.CleanDBNull(loSecondaryDataTable.Rows(0).Item("FlatExtraCode")) = "" Then
                            lsFlatExtraPT = "Null"
                        Else
                            lsFlatExtraPT = CStr(loSecondaryDataTable.Rows(0).Item("FlatExtraCode"))
                        End If
                    End If
                    loSecondaryDataTable.Dispose()

                    ' Get the current flat extra values of the response
                    If lsPermTableRateID.Trim() = "" Or lsPermTableRateID.Trim() = "Null" Then
                        ' Without a rating update, loDataTable still holds the status lookup, so
                        ' the Response row is read here to get the previous flat extra values.
                        loDataTable = coDataAccess.Execute("SELECT FinalRateID, FinalFlatExtraAmt, FinalFlatExtraCode, FinalFlatExtraTime FROM Response WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID).Tables(0)
                    End If

                    ' Keep the previous flat extra values as the initial ones
                    If coUtility.CleanDBNull(loDataTable.Rows(0).Item("FinalFlatExtraCode")) <> "" Then
                        ' The previous final flat extra amount, code and time become the initial
                        ' ones before the new values are written. FlatExtraYears and FlatAmount
                        ' pass through ToSQLNumber, so a blank value throws and leads to a retry.
                        coDataAccess.Execute("UPDATE Response SET InitialFlatExtraAmt = " & loDataTable.Rows(0).Item("FinalFlatExtraAmt") & ", InitialFlatExtraCode = " & loDataTable.Rows(0).Item("FinalFlatExtraCode") & ", InitialFlatExtraTime = " & loDataTable.Rows(0).Item("FinalFlatExtraTime") & ", FinalFlatExtraTime = " & ToSQLNumber(lsFlatExtraYears) & ", FinalFlatExtraCode = " & lsFlatExtraPT & ", FinalFlatExtraAmt = " & ToSQLNumber(lsFlatAmt) & " WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID)
                    Else
                        ' First flat extra for this response: only the Final columns are set.
                        coDataAccess.Execute("UPDATE Response SET FinalFlatExtraTime = " & ToSQLNumber(lsFlatExtraYears) & ", FinalFlatExtraCode = " & lsFlatExtraPT & ", FinalFlatExtraAmt = " & ToSQLNumber(lsFlatAmt) & " WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID)
                    End If

                End If

                ' Releases whichever table loDataTable last held on the paths above.
                loDataTable.Dispose()


                ' One timestamp serves as both first and last response date, so the two match on a
                ' first response.
                ldResponseDateTime = Now()

                loDataTable = coDataAccess.Execute("SELECT FirstResponseDate FROM Response WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID).Tables(0)

                ' Set the last response date and possibly the first
                If coUtility.CleanDBNull(loDataTable.Rows(0).Item("FirstResponseDate")) = "" Then
                    ' FirstResponseDate is set only when it is still empty, so later responses
                    ' keep the original date.
                    coDataAccess.Execute("UPDATE Response SET StatusCode = 'Received', FirstResponseDate = " & coUtility.SQLDate(ldResponseDateTime) & ", LastResponseDate = " & coUtility.SQLDate(ldResponseDateTime) & " WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID & "")
                Else
                    coDataAccess.Execute("UPDATE Response SET StatusCode = 'Received', LastResponseDate = " & coUtility.SQLDate(ldResponseDateTime) & " WHERE RequestID = " & lsRequestID & " AND CaseID = " & psCaseID & "")
                End If
                loDataTable.Dispose()

                ' Marks the queue row Received after each completed coverage. ResponseSuccess or
                ' ResponseError then sets the final state after the loop.
                coDataAccess.Execute("UPDATE XMLResponseQueue SET ResponseStatus = 'Received' WHERE ContactID = " & psContactID & " AND ID = " & psCaseID)

                ' Mark this coverage as completed
                lbComplete(liCount) = True

                ' Moves to the next slot only after this coverage's flag has been set.
                liCount = liCount + 1

            Next

            ' Starts true so that an empty coverage list counts as complete. Example: with three
            ' coverages where the second returns Processing, the flags are True, False, False, the
            ' result is false, and the case is rescheduled.
            lbReinsuranceRequestComplete = True

            For liCount = 0 To lbComplete.Length - 1
                ' The first unset flag settles the result, so the loop stops there.
                If Not lbComplete(liCount) Then
                    lbReinsuranceRequestComplete = False
                    Exit For
                End If
            Next


            ' On the incomplete path, lsMessage holds the reason set at the early exit that caused
            ' it.
            If lbReinsuranceRequestComplete Then

                ' Indicate that the request was a success
                ResponseSuccess(psCaseID, psContactID)

            Else

                ' User defined error
                ResponseError(psCaseID, psContactID, lsMessage, "Pending")

            End If

        Catch loException As Exception
            ' Indicate a pending error
            ResponseError(psCaseID, psContactID, loException.Message, "Pending")

        End Try

    End Sub


End Class
