Imports SenderConfiguration = SenderService.Configuration

''' <summary>
''' Sends queued cases through FACCase directly or through the running sender service, then checks
''' the queue and request statuses and the files that reach the extranet.
''' </summary>
Public Class SenderServiceTests

    ''' <summary>
    ''' Set up per test instance, so each test has its attachment in a folder of its own.
    ''' </summary>
    Private ReadOnly csAttachment As String = Path.Combine(NewFolder(), "application.pdf")

    Public Sub New()
        TestDatabase.Reset()
        ' The upload test compares these bytes one by one, so any change to the file in transit
        ' fails it.
        File.WriteAllBytes(csAttachment, New Byte() {37, 80, 68, 70, 0, 255, 13, 10, 1})
    End Sub

    Private Shared Function ExtranetTransport(ByVal psAddress As String, ByVal psPassword As String) As String
        Return "<TRANSPORT TYPE=""EXTRANET""><HTTPS UNAME=""fac"" PASSWORD=""" & psPassword & """ PROXYIP="""" PROXYUSERNAME="""" PROXYPASSWORD="""">" & psAddress & "</HTTPS></TRANSPORT>"
    End Function

    ''' <summary>A Pending queue row for the case, sent through the transport with the file, and its request.</summary>
    Private Sub QueueCase(ByVal piCaseID As Integer, ByVal psTransport As String, Optional ByVal psFile As String = Nothing)
        ' The request's CaseID equals the queue row's ID, which is the join that Status relies on;
        ' the request starts as REQUEST_PENDING.
        TestDatabase.Query("INSERT INTO Request (CaseID, ReinsurerID, ContactID, StatusCode) VALUES (@p0, 1, 1, 'REQUEST_PENDING')", piCaseID)
        ' A psFile of Nothing means the attachment made in the constructor, and the request XML
        ' names the ceding admin contact that the upload must keep.
        TestDatabase.Query("INSERT INTO XMLSendQueue (ID, ContactID, JobXML, RequestXML, SendStatus) VALUES (@p0, 1, @p1, @p2, 'Pending')", piCaseID,
            "<Job><REINSURER>" & psTransport & "</REINSURER><FILES><FILE>" & If(psFile, csAttachment) & "</FILE></FILES></Job>",
            "<Cases><Case ID=""" & piCaseID & """><CedingCompany Name=""Ceding Life""><CedingAdminContact Email=""admin@ceding.test""/></CedingCompany></Case></Cases>")
    End Sub

    ''' <summary>
    ''' Settings are loaded fresh for each send, so SetConfig changes made earlier in the test
    ''' apply.
    ''' </summary>
    Private Shared Sub Send(ByVal piCaseID As Integer)
        Dim loConfiguration As New SenderConfiguration()
        loConfiguration.Load()
        Dim loCase As New Global.SenderService.FACCase(loConfiguration)
        loCase.CaseID = CStr(piCaseID)
        loCase.Send()
    End Sub

    Private Shared Function Status(ByVal piCaseID As Integer) As String
        ' Joins the queue status and the request status with a space, so one string such as Sent
        ' REQUEST_SENT checks both at once.
        Return CStr(TestDatabase.Scalar("SELECT SendStatus || ' ' || Request.StatusCode FROM XMLSendQueue JOIN Request ON Request.CaseID = XMLSendQueue.ID WHERE ID = @p0", piCaseID))
    End Function

    <Fact>
    Public Sub SendUploadsTheCaseAndItsFilesToTheExtranet()
        Using loExtranet As New Extranet()
            QueueCase(201, ExtranetTransport(loExtranet.Address, "secret"))
            Send(201)
            Assert.Equal("Sent REQUEST_SENT", Status(201))
            ' The uploaded XML has a space before the closing slash, so the match uses that form.
            Assert.Contains("<CedingAdminContact Email=""admin@ceding.test"" />", File.ReadAllText(Path.Combine(loExtranet.Folder, "201.xml")))
            Assert.Equal(File.ReadAllBytes(csAttachment), File.ReadAllBytes(Path.Combine(loExtranet.Folder, "application.pdf")))
        End Using
    End Sub

    <Theory>
    <InlineData("wrong", Nothing, "(401) Unauthorized")>
    <InlineData("secret", "/nowhere/missing.pdf", "One or more of the files attached are not accessible.")>
    Public Sub SendFailsTheCaseWhenTheExtranetRefusesOrAFileIsMissing(ByVal psPassword As String, ByVal psFile As String, ByVal psMessage As String)
        Using loExtranet As New Extranet()
            QueueCase(202, ExtranetTransport(loExtranet.Address, psPassword), psFile)
            Send(202)
            ' Either failure leaves the extranet folder empty, with neither the case XML nor its
            ' file kept.
            Assert.Empty(Directory.GetFiles(loExtranet.Folder))
        End Using
        Assert.Equal("Failed REQUEST_FAILED", Status(202))
        ' The message is matched only in part, since the stored text can carry more around the
        ' expected phrase.
        Assert.Contains(psMessage, CStr(TestDatabase.Scalar("SELECT ErrorMessage FROM XMLSendQueue")))
    End Sub

    <Fact>
    Public Sub SendByEmailIsRefusedByTheMailComponentsLicence()
        QueueCase(203, "<TRANSPORT TYPE=""EMAIL""><SMTP UNAME="""" PASSWORD="""" CERTIFICATE=""cert"" RECIPIENT=""fac@reinsurer.test"">127.0.0.1</SMTP></TRANSPORT>")
        Send(203)
        Assert.Equal("Failed REQUEST_FAILED", Status(203))
        ' The failure comes from the mail component's licence, not from the SMTP address.
        Assert.Contains("not unlocked", CStr(TestDatabase.Scalar("SELECT ErrorMessage FROM XMLSendQueue")))
    End Sub

    <Fact>
    Public Sub ServiceSendsEveryPendingCaseThenStopsWithinSeconds()
        ' Two threads for three cases and an interval of 1, and all three must be Sent within the
        ' 60 second wait.
        TestDatabase.SetConfig("SenderApp_Threads", 2)
        TestDatabase.SetConfig("SenderApp_Interval", 1)
        Using loExtranet As New Extranet()
            For liCase As Integer = 301 To 303
                QueueCase(liCase, ExtranetTransport(loExtranet.Address, "secret"))
            Next
            Using loService As New MonoService(Path.Combine(OutputFolder, "SenderService.exe"))
                Assert.True(WaitFor(Function() loService.Running() IsNot Nothing, 10))
                Assert.True(WaitFor(Function() CInt(TestDatabase.Scalar("SELECT COUNT(*) FROM XMLSendQueue WHERE SendStatus = 'Sent'")) = 3, 60))
                loService.Stop()
                ' Once the queue is empty, the stop must finish within 5 seconds.
                Assert.True(WaitFor(Function() loService.Running() Is Nothing, 5))
            End Using
            ' Three case XMLs but only one application.pdf, because every case sends the same
            ' attachment.
            Assert.Equal({"301.xml", "302.xml", "303.xml", "application.pdf"}, Directory.GetFiles(loExtranet.Folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        End Using
    End Sub

    <Fact>
    Public Sub CasesAreDueInTheStartHourWhateverTheCulture()
        ' The start time is set as text to half past the current hour, so the check below falls
        ' inside the start hour.
        TestDatabase.SetConfig("SenderApp_StartTime", Nothing, Now.ToString("HH") & ":30")
        Dim loConfiguration As New SenderConfiguration()
        ' Settings are loaded under the current culture, while SendCases runs under another
        ' culture, so the start hour check must not depend on how dates are written.
        loConfiguration.Load()
        ' ar-SA writes dates day first, in the Um al-Qura calendar.
        InCulture("ar-SA", Sub() Assert.True(loConfiguration.SendCases()))
    End Sub

    <Fact>
    Public Sub ServiceReportsFailuresInTheReportHourAndSendsNothingWhenDisabled()
        ' With sending disabled and the report hour set to now, the service only reports.
        TestDatabase.SetConfig("SendingEnabled", 0)
        TestDatabase.SetConfig("SenderApp_ReportSendTime", Now.Hour)
        QueueCase(401, ExtranetTransport("http://127.0.0.1:1/", "secret"))
        QueueCase(402, ExtranetTransport("http://127.0.0.1:1/", "secret"))
        ' Only case 401 is a failure, stopped now, while 402 stays as queued.
        TestDatabase.Query("UPDATE XMLSendQueue SET SendStatus = 'Failed', ErrorMessage = 'Refused by reinsurer.', TimeStop = @p0 WHERE ID = 401", Now)
        Using loService As New MonoService(Path.Combine(OutputFolder, "SenderService.exe"))
            ' The report date leaves the value that Reset gave it once the service has made its
            ' report pass.
            Assert.True(WaitFor(Function() CStr(TestDatabase.Scalar("SELECT TextValue FROM ConfigInfo WHERE ConfigKey = 'SenderApp_ReportDate'")) <> "01/01/2000", 60))
        End Using
        Assert.Equal(Today, CDate(TestDatabase.Scalar("SELECT TextValue FROM ConfigInfo WHERE ConfigKey = 'SenderApp_ReportDate'")))
        ' The report goes out by email, which the unlicensed mail component refuses, and the
        ' service logs that as an entry of type 2.
        Assert.True(WaitFor(Function() EventLogEntries().Any(Function(e) e.Contains("EntryType: 2") And e.Contains("Source: Sender Service") And e.Contains("SendEmail: the component is not unlocked.")), 5))
        ' With sending disabled, case 402 is neither sent nor failed.
        Assert.Equal("Pending REQUEST_PENDING", Status(402))
    End Sub

End Class
