' Stand-in for the reinsurers' extranet, which cannot be reached from here.
' Usage: Extranet.exe <prefix> <user> <password> <folder>, the prefix on loopback, such as
' http://127.0.0.1:8085/. Each post must carry Basic credentials for that user, else 401. Its
' multipart body is read: a part holding a TXLife request whose TransType tc is 55102 asks for
' the status of a case, answered with <TransRefGUID>.xml from the folder, else with
' <TXResponseCriticalError>; any other post is an upload whose file parts are stored in the
' folder under their file names, answered with SUCCESS.
Module Program

    ' ISO-8859-1 maps each byte to one character and back, so file contents pass unchanged.
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Sub Main(ByVal args() As String)
        Dim lsExpected As String = "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(args(1) & ":" & args(2)))
        Dim lsFolder As String = args(3)
        Directory.CreateDirectory(lsFolder)

        Dim loListener As New HttpListener()
        loListener.Prefixes.Add(args(0))
        loListener.Start()
        Console.WriteLine("Listening on " & args(0))

        Do
            Dim loContext As HttpListenerContext = loListener.GetContext()
            Try
                If loContext.Request.Headers("Authorization") <> lsExpected Then
                    loContext.Response.StatusCode = 401
                    loContext.Response.AddHeader("WWW-Authenticate", "Basic realm=""Extranet""")
                    loContext.Response.Close()
                Else
                    Reply(loContext.Response, Answer(loContext.Request, lsFolder))
                End If
            Catch loException As Exception
                Console.WriteLine(loException.ToString())
                loContext.Response.Abort()
            End Try
        Loop
    End Sub

    Private Function Answer(ByVal poRequest As HttpListenerRequest, ByVal psFolder As String) As String
        Dim lsBody As String
        Using loReader As New StreamReader(poRequest.InputStream, Latin1)
            lsBody = loReader.ReadToEnd()
        End Using

        Dim lsContentType As String = poRequest.ContentType
        Dim lsBoundary As String = "--" & lsContentType.Substring(lsContentType.IndexOf("boundary=") + "boundary=".Length).Trim().Trim(""""c)
        Dim lsParts() As String = lsBody.Split(New String() {lsBoundary}, StringSplitOptions.None)
        Dim liStored As Integer = 0

        ' The first piece comes before the first boundary, the last after the closing one.
        For liPart As Integer = 1 To lsParts.Length - 2
            Dim lsPart As String = lsParts(liPart)
            Dim liHeaderEnd As Integer = lsPart.IndexOf(vbCrLf & vbCrLf)
            If liHeaderEnd < 0 Then Continue For
            Dim lsHeaders As String = lsPart.Substring(0, liHeaderEnd)
            Dim lsContent As String = lsPart.Substring(liHeaderEnd + 4)
            If lsContent.EndsWith(vbCrLf) Then lsContent = lsContent.Substring(0, lsContent.Length - 2)

            Dim lsTransRefGUID As String = StatusRequest(lsContent)
            If lsTransRefGUID IsNot Nothing Then
                Dim lsAnswer As String = Path.Combine(psFolder, Path.GetFileName(lsTransRefGUID) & ".xml")
                If File.Exists(lsAnswer) Then Return File.ReadAllText(lsAnswer)
                Return "<?xml version=""1.0""?><TXResponseCriticalError>No status for " & Security.SecurityElement.Escape(lsTransRefGUID) & ".</TXResponseCriticalError>"
            End If

            Dim lsFileName As String = FileName(lsHeaders)
            If lsFileName <> "" Then
                File.WriteAllBytes(Path.Combine(psFolder, lsFileName), Latin1.GetBytes(lsContent))
                liStored += 1
            End If
        Next

        Return "SUCCESS " & liStored & " file(s) stored."
    End Function

    ''' <summary>The TransRefGUID of a TXLife request with TransType tc 55102, else Nothing.</summary>
    Private Function StatusRequest(ByVal psContent As String) As String
        If Not psContent.Contains("<TXLife") Then Return Nothing
        Dim loDocument As New XmlDocument()
        Try
            loDocument.LoadXml(psContent)
        Catch loException As XmlException
            Return Nothing
        End Try
        Dim loTransType As XmlNode = loDocument.SelectSingleNode("/TXLife/TXLifeRequest/TransType/@tc")
        If loTransType Is Nothing OrElse loTransType.Value <> "55102" Then Return Nothing
        Dim loGUID As XmlNode = loDocument.SelectSingleNode("/TXLife/TXLifeRequest/TransRefGUID")
        Return If(loGUID Is Nothing, "", loGUID.InnerText.Trim())
    End Function

    ''' <summary>The last path segment of the part's filename, or "" for a plain field.</summary>
    Private Function FileName(ByVal psHeaders As String) As String
        For Each lsLine As String In psHeaders.Split(New String() {vbCrLf}, StringSplitOptions.None)
            Dim liStart As Integer = lsLine.IndexOf("filename=""")
            If lsLine.StartsWith("Content-Disposition", StringComparison.OrdinalIgnoreCase) And liStart >= 0 Then
                Dim lsName As String = lsLine.Substring(liStart + "filename=""".Length).TrimEnd()
                lsName = lsName.Substring(0, lsName.Length - 1).Replace("\"c, "/"c)
                Return lsName.Substring(lsName.LastIndexOf("/"c) + 1)
            End If
        Next
        Return ""
    End Function

    Private Sub Reply(ByVal poResponse As HttpListenerResponse, ByVal psText As String)
        Dim laBytes() As Byte = Encoding.ASCII.GetBytes(psText)
        poResponse.ContentType = "text/xml"
        poResponse.ContentLength64 = laBytes.Length
        poResponse.OutputStream.Write(laBytes, 0, laBytes.Length)
        poResponse.Close()
    End Sub

End Module
