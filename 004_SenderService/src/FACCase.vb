Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Net
Imports Chilkat

''' <summary>
''' Delivers the queued requests of one case to a reinsurer. Send reads the Pending queue rows, and
''' SendExtranet or SendEmail delivers each row. SendStart, SendSuccess and SendError record the
''' progress of each attempt in the XMLSendQueue and Request tables.
''' </summary>
Public Class FACCase
    
    ''' <summary>
    ''' Must be set before Send is called. It is parsed with CInt, so a non-numeric value makes Send
    ''' fail before any row is read. It matches XMLSendQueue.ID and Request.CaseID.
    ''' </summary>
    Public CaseID As String
    
    ''' <summary>
    ''' Shared by Send and the three status writers. Each of them opens and closes it around its own
    ''' statements, so no connection stays open while a transfer runs.
    ''' </summary>
    Private coDataAccess As DataAccess
    Private coUtility As Utility
    Private coConfiguration As Configuration

#Region " Constructors "

    ''' <summary>
    ''' The configuration supplies the database provider and connection string, and it is handed on
    ''' to Utility for event logging and SQL date formatting.
    ''' </summary>
    Public Sub New(ByVal poConfiguration As Configuration)

        coDataAccess = New DataAccess(poConfiguration.DatabaseProvider)
        coUtility = New Utility(poConfiguration)
        coConfiguration = poConfiguration

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Sends each Pending queue row of CaseID through the transport that its job names. A worker
    ''' thread runs it; each row ends Sent or Failed.
    ''' </summary>
    Public Sub Send()

        Dim loDataTable As DataTable
        Dim loRow As DataRow
        Dim loJobXML As XmlDocument
        Dim loCaseXML As XmlDocument
        Dim loReinsurerNode As XmlElement
        Dim loTransport As XmlElement
        Dim loFileNodes As XmlNodeList
        Dim laFiles() As String
        Dim liLoop As Integer

        Try

            coDataAccess.Open(coConfiguration.DatabaseConnectionString)
            ' The rows are ordered by ContactID, so one case's contacts are sent in ascending
            ' ContactID order, one after another on this thread.
            loDataTable = coDataAccess.Execute("SELECT ID, ContactID, JobXML, RequestXML FROM XMLSendQueue WHERE ID = {0} AND SendStatus = {1} ORDER BY ContactID", CInt(CaseID), "Pending").Tables(0)
            ' The connection is closed before any transfer starts, because SendStart, SendSuccess
            ' and SendError each reopen it themselves.
            coDataAccess.Close()

            For Each loRow In loDataTable.Rows

                Try

                    loJobXML = New XmlDocument
                    loJobXML.LoadXml(CStr(loRow("JobXML")))
                    loCaseXML = New XmlDocument
                    loCaseXML.LoadXml(CStr(loRow("RequestXML")))

                    loFileNodes = loJobXML.SelectNodes("/Job/FILES/FILE")
                    ' With no FILE nodes this becomes ReDim laFiles(-1), which gives an empty
                    ' array. The transport methods then reject the row with "There were no files
                    ' attached."
                    ReDim laFiles(loFileNodes.Count - 1)
                    For liLoop = 0 To loFileNodes.Count - 1
                        laFiles(liLoop) = loFileNodes(liLoop).InnerText.Trim
                    Next

                    loReinsurerNode = CType(loJobXML.SelectSingleNode("/Job/REINSURER"), XmlElement)

                    ' The EXTRANET transport is tested before EMAIL. A reinsurer node that has
                    ' both therefore always gets the upload, and the email branch is never taken
                    ' for it.
                    If Not loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EXTRANET']") Is Nothing Then
                        loTransport = CType(loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EXTRANET']/HTTPS"), XmlElement)
                        SendExtranet(loTransport.InnerText.Trim, loTransport.GetAttribute("UNAME"), loTransport.GetAttribute("PASSWORD"), _
                            loTransport.GetAttribute("PROXYIP"), loTransport.GetAttribute("PROXYUSERNAME"), loTransport.GetAttribute("PROXYPASSWORD"), _
                            CStr(loRow("ID")), CStr(loRow("ContactID")), laFiles, loCaseXML)
                    ElseIf Not loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EMAIL']") Is Nothing Then
                        loTransport = CType(loReinsurerNode.SelectSingleNode("TRANSPORT[@TYPE='EMAIL']/SMTP"), XmlElement)
                        SendEmail(loTransport.InnerText.Trim, loTransport.GetAttribute("UNAME"), loTransport.GetAttribute("PASSWORD"), _
                            loTransport.GetAttribute("CERTIFICATE"), loTransport.GetAttribute("RECIPIENT"), _
                            CStr(loRow("ID")), CStr(loRow("ContactID")), laFiles, loCaseXML)
                    Else
                        Throw New Exception("No known transport for the reinsurer.")
                    End If

                Catch loException As Exception

                    ' This catch handles failures that happen before a transport method runs: bad
                    ' XML, a missing REINSURER or transport child, or an unknown transport. Those
                    ' rows go straight to Failed without SendStart stamping TimeStart. The other
                    ' rows still run.
                    SendError(CStr(loRow("ID")), CStr(loRow("ContactID")), loException)

                End Try

            Next

            loDataTable.Dispose()

        Catch loException As Exception

            ' This is reached only when the queue read or the loop itself fails. The error is
            ' written to the event log alone, so no row status changes.
            coUtility.WriteToEventLog("Send error:" & vbCrLf & vbCrLf & loException.ToString, EventLogEntryType.Error)

        End Try

    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Posts the case XML and every job file as one multipart/form-data request. The request uses
    ''' the fixed boundary FACFileUpload, Basic authentication and an optional proxy. It returns
    ''' True and marks the row Sent only when the reply starts with SUCCESS. Any exception marks the
    ''' row Failed and returns False.
    ''' </summary>
    Private Function SendExtranet(ByVal psSiteAddress As String, ByVal psUsername As String, ByVal psPassword As String, _
        ByVal psProxyAddress As String, ByVal psProxyUsername As String, ByVal psProxyPassword As String, _
        ByVal psCaseID As String, ByVal psContactID As String, ByVal paFiles() As String, _
        ByVal poCaseXML As XmlDocument) As Boolean

        Try

            SendStart(psCaseID, psContactID)

            Dim llFileSize As Integer = 0
            Dim liLoop As Integer = 0

            If paFiles.Length <= 0 Then
                Throw New Exception("There were no files attached.")
            End If

            ' Every file is checked for existence and non-zero length before any bytes go out, so
            ' a bad file fails the row before the HTTP request is created.
            For liLoop = 0 To paFiles.Length - 1
                If File.Exists(paFiles(liLoop)) Then
                    Dim loFile As FileStream = File.OpenRead(paFiles(liLoop).Trim)
                    llFileSize = loFile.Length
                    loFile.Close()
                    If llFileSize <= 0 Then
                        Throw New Exception("One or more of the files attached has a zero length.")
                    End If
                Else
                    Throw New Exception("One or more of the files attached are not accessible.")
                End If
            Next

            ' Each part is a four-slot array: the text before the content, the content (text, or a
            ' file path for attachments), a trailing CRLF, and the part's length. The length is
            ' needed because the whole request size must be known before writing.
            Dim laHeaderBytes(3) As Object
            Dim laBodyBytes() As Object
            Dim laFooterBytes(0) As Object
            Dim laBuffer(3) As Object

            laBuffer(0) = "--FACFileUpload" & vbCrLf & "Content-Disposition: form-data; name=""subject""" & vbCrLf & vbCrLf & "Facultative Upload To "
            laBuffer(1) = poCaseXML.SelectSingleNode("/Cases/Case/CedingCompany/@Name").Value.Trim
            laBuffer(2) = vbCrLf
            ' Slot 3 adds up the character lengths of the three slots. For example, the footer
            ' built below gives 17 for "--FACFileUpload--", 0 for the empty content and 2 for
            ' CRLF, which makes 19.
            laBuffer(3) = laBuffer(0).Length + laBuffer(1).Length + laBuffer(2).Length
            ' laBuffer is reused for every part, so each part stores a copy. Without Clone, every
            ' entry would point at the same array and hold the last part's values.
            laHeaderBytes(0) = laBuffer.Clone

            laBuffer(0) = "--FACFileUpload" & vbCrLf & "Content-Disposition: form-data; name=""comments""" & vbCrLf & vbCrLf & "Files Attached: "
            ' The count includes the case XML sent as file1. Three job files therefore give "4"
            ' here and in numberOfFiles.
            laBuffer(1) = (paFiles.Length + 1).ToString
            laBuffer(2) = vbCrLf
            laBuffer(3) = laBuffer(0).Length + laBuffer(1).Length + laBuffer(2).Length
            laHeaderBytes(1) = laBuffer.Clone

            laBuffer(0) = "--FACFileUpload" & vbCrLf & "Content-Disposition: form-data; name=""numberOfFiles""" & vbCrLf & vbCrLf
            laBuffer(1) = (paFiles.Length + 1).ToString
            laBuffer(2) = vbCrLf
            laBuffer(3) = laBuffer(0).Length + laBuffer(1).Length + laBuffer(2).Length
            laHeaderBytes(2) = laBuffer.Clone

            ' The case XML travels as the first file part, named after the case ID with an .xml
            ' extension. Its content is the document's markup text.
            laBuffer(0) = "--FACFileUpload" & vbCrLf & "Content-Disposition: form-data; name=""file1""; filename=""" & psCaseID & ".xml""" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf
            laBuffer(1) = poCaseXML.InnerXml.Trim
            laBuffer(2) = vbCrLf
            laBuffer(3) = laBuffer(0).Length + laBuffer(1).Length + laBuffer(2).Length
            laHeaderBytes(3) = laBuffer.Clone

            For liLoop = 0 To paFiles.Length - 1
                ReDim Preserve laBodyBytes(liLoop)
                Dim loAttachment As FileStream = File.OpenRead(paFiles(liLoop))

                ' Job files are numbered from file2 onward, because file1 is the case XML. The
                ' filename sent is the path exactly as the job XML gave it.
                laBuffer(0) = "--FACFileUpload" & vbCrLf & "Content-Disposition: form-data; name=""file" & (liLoop + 2).ToString & """; filename=""" & paFiles(liLoop) & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf
                laBuffer(1) = paFiles(liLoop)
                laBuffer(2) = vbCrLf
                ' For attachments, slot 1 holds the path, not the content. The length therefore
                ' uses the file's byte length, since the file bytes, not the path, are streamed
                ' later.
                laBuffer(3) = laBuffer(0).Length + loAttachment.Length + laBuffer(2).Length
                loAttachment.Close()
                laBodyBytes(liLoop) = laBuffer.Clone

            Next

            laBuffer(0) = "--FACFileUpload--"
            laBuffer(1) = ""
            laBuffer(2) = vbCrLf
            laBuffer(3) = laBuffer(0).Length + laBuffer(1).Length + laBuffer(2).Length
            laFooterBytes(0) = laBuffer.Clone

            ' The header, body and footer lengths are summed into Content-Length. With write
            ' buffering turned off, HttpWebRequest needs this value set before the body is
            ' written.
            Dim llRequestLength As Long = 0

            For liLoop = 0 To laHeaderBytes.Length - 1
                llRequestLength += laHeaderBytes(liLoop)(3)
            Next

            For liLoop = 0 To laBodyBytes.Length - 1
                llRequestLength += laBodyBytes(liLoop)(3)
            Next

            For liLoop = 0 To laFooterBytes.Length - 1
                llRequestLength += laFooterBytes(liLoop)(3)
            Next

            Dim loRequest As HttpWebRequest = HttpWebRequest.Create(psSiteAddress)
            loRequest.AllowWriteStreamBuffering = False
            loRequest.ContentType = "multipart/form-data; boundary=FACFileUpload"
            loRequest.ContentLength = llRequestLength

            ' Basic authentication is built by hand as the Base64 form of "username:password" in
            ' ASCII.
            loRequest.Headers.Add("Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(psUsername & ":" & psPassword)))
            loRequest.KeepAlive = True
            loRequest.Method = "POST"
            loRequest.Pipelined = True
            ' The timeout is in milliseconds, so large uploads are given one hour.
            loRequest.Timeout = 3600000

            ' GetAttribute returns an empty string for a missing PROXYIP, so without that
            ' attribute the request keeps its default proxy setting.
            If psProxyAddress.Length > 0 Then
                Dim loProxy As New WebProxy
                loProxy.Address = New Uri(CleanProxyAddress(psProxyAddress))
                loProxy.Credentials = New NetworkCredential(psProxyUsername, psProxyPassword)
                loRequest.Proxy = loProxy
            End If

            Dim loStream As Stream = loRequest.GetRequestStream()
            Dim loEncoding As ASCIIEncoding = New ASCIIEncoding

            ' Text parts are written as ASCII in the same order their lengths were summed: prefix,
            ' content, then CRLF.
            For liLoop = 0 To laHeaderBytes.Length - 1
                loStream.Write(loEncoding.GetBytes(laHeaderBytes(liLoop)(0)), 0, loEncoding.GetBytes(laHeaderBytes(liLoop)(0)).Length)
                loStream.Write(loEncoding.GetBytes(laHeaderBytes(liLoop)(1)), 0, loEncoding.GetBytes(laHeaderBytes(liLoop)(1)).Length)
                loStream.Write(loEncoding.GetBytes(laHeaderBytes(liLoop)(2)), 0, loEncoding.GetBytes(laHeaderBytes(liLoop)(2)).Length)
            Next

            For liLoop = 0 To laBodyBytes.Length - 1
                loStream.Write(loEncoding.GetBytes(laBodyBytes(liLoop)(0)), 0, loEncoding.GetBytes(laBodyBytes(liLoop)(0)).Length)

                ' The file is reopened from the path in slot 1 and streamed in chunks of at most
                ' 10000 bytes. A 25000-byte file goes out as 10000, 10000 and 5000 bytes. A
                ' 4000-byte file goes out in a single 4000-byte write.
                Dim loAttachment As FileStream = File.OpenRead(laBodyBytes(liLoop)(1))
                Dim llBytesRead As Long = 0
                Dim llBytesToRead As Integer = 10000

                If loAttachment.Length < llBytesToRead Then
                    llBytesToRead = loAttachment.Length
                End If

                Do While llBytesRead < loAttachment.Length
                    Dim laData(llBytesToRead - 1) As Byte
                    loAttachment.Read(laData, 0, llBytesToRead)
                    loStream.Write(laData, 0, llBytesToRead)
                    llBytesRead += llBytesToRead
                    ' The last chunk is shrunk to the bytes that remain. After the final chunk the
                    ' size becomes 0, and the loop ends because every byte has been counted.
                    If (loAttachment.Length - llBytesRead) < llBytesToRead Then
                        llBytesToRead = loAttachment.Length - llBytesRead
                    End If
                Loop
                loAttachment.Close()

                loStream.Write(loEncoding.GetBytes(laBodyBytes(liLoop)(2)), 0, loEncoding.GetBytes(laBodyBytes(liLoop)(2)).Length)

            Next

            For liLoop = 0 To laFooterBytes.Length - 1
                loStream.Write(loEncoding.GetBytes(laFooterBytes(liLoop)(0)), 0, loEncoding.GetBytes(laFooterBytes(liLoop)(0)).Length)
                loStream.Write(loEncoding.GetBytes(laFooterBytes(liLoop)(1)), 0, loEncoding.GetBytes(laFooterBytes(liLoop)(1)).Length)
                loStream.Write(loEncoding.GetBytes(laFooterBytes(liLoop)(2)), 0, loEncoding.GetBytes(laFooterBytes(liLoop)(2)).Length)
            Next

            ' Closing the request stream completes the upload, and only then is the reply read.
            loStream.Close()
            loStream = Nothing
            Dim loResponse As HttpWebResponse = loRequest.GetResponse
            Dim loReader As StreamReader = New StreamReader(loResponse.GetResponseStream(), Encoding.ASCII)
            Dim lsResults As String = loReader.ReadToEnd()
            loReader.Close()

            ' The reply must start with SUCCESS, in any letter case. Any other reply text becomes
            ' the exception message that SendError stores on the queue row.
            If Not lsResults.ToUpper.StartsWith("SUCCESS") Then
                Throw New Exception(lsResults.Trim)
            End If

            loRequest = Nothing

            SendSuccess(psCaseID, psContactID)
            SendExtranet = True

        Catch loException As Exception

            SendError(psCaseID, psContactID, loException)
            SendExtranet = False

        End Try

    End Function

    ''' <summary>
    ''' Sends the job files as attachments to the reinsurer's RECIPIENT, encrypted with that
    ''' reinsurer's certificate. The case XML is not attached. It supplies only the sender address
    ''' and the subject. The status handling matches SendExtranet: Sent and True on success, Failed
    ''' and False on any exception.
    ''' </summary>
    Private Function SendEmail(ByVal psSMTPServer As String, ByVal psUsername As String, ByVal psPassword As String, _
        ByVal psCertificatePath As String, ByVal psRecipient As String, ByVal psCaseID As String, ByVal psContactID As String, _
        ByVal paFiles() As String, ByVal poCaseXML As XmlDocument) As Boolean

        Try

            SendStart(psCaseID, psContactID)

            If paFiles.Length <= 0 Then
                Throw New Exception("There were no files attached.")
            End If

            Dim llFileSize As Integer = 0
            Dim liLoop As Integer = 0
            Dim loFile As FileStream

            ' As with the extranet upload, every file must exist and be non-empty before the mail
            ' is built.
            For liLoop = 0 To paFiles.Length - 1
                If File.Exists(paFiles(liLoop)) Then
                    loFile = File.OpenRead(paFiles(liLoop).Trim)
                    llFileSize = loFile.Length
                    loFile.Close()
                    If llFileSize <= 0 Then
                        Throw New Exception("One or more of the files attached has a zero length.")
                    End If
                Else
                    Throw New Exception("One or more of the files attached are not accessible.")
                End If
            Next

            loFile = Nothing
            Dim loMailer As New Chilkat.MailMan
            loMailer.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
            loMailer.SmtpHost = psSMTPServer.Trim
            ' SMTP credentials are set only when a username is given. Otherwise the host is used
            ' without authentication.
            If psUsername.Trim <> "" Then
                loMailer.SmtpUsername = psUsername.Trim
                loMailer.SmtpPassword = psPassword.Trim
            End If

            Dim loCert As New Chilkat.Cert
            ' The certificate is loaded from the CERTIFICATE attribute value through
            ' SetFromEncoded, and is later used to encrypt the message to the recipient.
            loCert.SetFromEncoded(psCertificatePath)

            Dim loCsp As New Chilkat.Csp
            loCsp.SetProviderMicrosoftEnhanced()
            ' The message is encrypted with 3DES through the Microsoft enhanced cryptographic
            ' provider.
            loCsp.SetEncryptAlgorithm("3DES")

            Dim loEmail As New Chilkat.Email

            ' A case XML without a ceding admin contact email makes .Value fail with a
            ' NullReferenceException, and the row is marked Failed.
            loEmail.From = poCaseXML.SelectSingleNode("/Cases/Case/CedingCompany/CedingAdminContact/@Email").Value.Trim
            ' The recipient string serves as both the display name and the address.
            loEmail.AddTo(psRecipient.Trim, psRecipient.Trim)
            loEmail.Subject = "Facultative Request From " & poCaseXML.SelectSingleNode("/Cases/Case/CedingCompany/@Name").Value.Trim
            loEmail.Body = "Facultative Request From " & poCaseXML.SelectSingleNode("/Cases/Case/CedingCompany/@Name").Value.Trim

            For liLoop = 0 To paFiles.Length - 1
                loEmail.AddFileAttachment(paFiles(liLoop).Trim)
            Next

            loEmail.SendEncrypted = True
            loEmail.SetEncryptCert(loCert)
            loEmail.SetCSP(loCsp)

            ' SendEmail reports failure by returning False, so the mailer's last error text is
            ' turned into an exception for SendError to record.
            If Not loMailer.SendEmail(loEmail) Then
                Throw New Exception(loMailer.LastErrorHtml.Trim)
            End If

            SendSuccess(psCaseID, psContactID)
            SendEmail = True

        Catch loException As Exception

            SendError(psCaseID, psContactID, loException)
            SendEmail = False

        End Try

    End Function

    ''' <summary>
    ''' Marks a row as in progress. It clears the old error, stamps TimeStart and blanks TimeStop,
    ''' and leaves SendStatus as it is. The row stays Pending until SendSuccess or SendError runs.
    ''' </summary>
    Private Sub SendStart(ByVal psCaseID As String, ByVal psContactID As String)

        coDataAccess.Open(coConfiguration.DatabaseConnectionString)

        coDataAccess.Execute("UPDATE XMLSendQueue SET ErrorMessage = '', TimeStart = " & coUtility.SQLDate(Now) & _
            ", TimeStop = NULL" & _
            " WHERE ID = " & psCaseID & " AND ContactID = " & psContactID)

        coDataAccess.Close()

    End Sub

    ''' <summary>
    ''' Two tables are updated for the same case and contact. The queue row becomes Sent, and the
    ''' Request row gets REQUEST_SENT with its submitted date. The queue is keyed by ID and the
    ''' Request table by CaseID, which hold the same value.
    ''' </summary>
    Private Sub SendSuccess(ByVal psCaseID As String, ByVal psContactID As String)

        coDataAccess.Open(coConfiguration.DatabaseConnectionString)

        coDataAccess.Execute("UPDATE XMLSendQueue SET ErrorMessage = 'Success', SendStatus = 'Sent', TimeStop = " & coUtility.SQLDate(Now) & _
            " WHERE ID = " & psCaseID & " AND ContactID = " & psContactID)

        coDataAccess.Execute("UPDATE Request SET StatusCode = 'REQUEST_SENT', SubmittedDate = " & coUtility.SQLDate(Now) & _
            " WHERE CaseID = " & psCaseID & " AND ContactID = " & psContactID)

        coDataAccess.Close()

    End Sub

    ''' <summary>
    ''' The full exception is written to the event log first. Only its trimmed message is kept on
    ''' the queue row.
    ''' </summary>
    Private Sub SendError(ByVal psCaseID As String, ByVal psContactID As String, ByVal poException As Exception)

        coUtility.WriteToEventLog("Send Error:" & vbCrLf & vbCrLf & poException.ToString, EventLogEntryType.Error)

        coDataAccess.Open(coConfiguration.DatabaseConnectionString)

        ' Single quotes are doubled so that the message fits inside the SQL string literal. For
        ' example, "can't" is stored through 'can''t'.
        coDataAccess.Execute("UPDATE XMLSendQueue SET ErrorMessage = '" & poException.Message.Trim.Replace("'", "''") & "', SendStatus = 'Failed', TimeStop = " & coUtility.SQLDate(Now) & _
            " WHERE ID = " & psCaseID & " AND ContactID = " & psContactID)

        ' SubmittedDate is stamped on failure too, so it records the time of the last attempt
        ' rather than only of a successful one.
        coDataAccess.Execute("UPDATE Request SET StatusCode = 'REQUEST_FAILED', SubmittedDate = " & coUtility.SQLDate(Now) & _
            " WHERE CaseID = " & psCaseID & " AND ContactID = " & psContactID)

        coDataAccess.Close()

    End Sub

    Private Function CleanProxyAddress(ByVal psAddress As String) As String

        Dim lsAddress As String = psAddress

        If Not (lsAddress.ToLower.StartsWith("http://") Or lsAddress.ToLower.StartsWith("https://")) Then
            lsAddress = "http://" & lsAddress
        End If

        Return lsAddress

    End Function

#End Region

End Class
