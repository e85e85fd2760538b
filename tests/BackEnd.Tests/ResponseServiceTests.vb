Imports ResponseConfiguration = ResponseService.Configuration

''' <summary>
''' Runs the response processor directly, and as a running service, against a queued case, then
''' reads the queue, response, rate and benefit rows back to see what it wrote.
''' </summary>
Public Class ResponseServiceTests

    Public Sub New()
        ' Reset truncates the case tables and restarts their identities, which is why the rows
        ' that QueueCase inserts get ID 1 and the tests can refer to request 1 and benefit 1.
        TestDatabase.Reset()
    End Sub

    ''' <summary>Case 100 of reinsurer 1 for John Smith: the Life benefit requested, its queue row being sent.</summary>
    Private Sub QueueCase(ByVal psExtranet As String, Optional ByVal piRetry As Integer = 0, Optional ByVal psStatus As String = "Sending", Optional ByVal pdTimeStart As Date = Nothing)
        TestDatabase.Query("INSERT INTO Reinsurer VALUES (1, 'Acme Re')")
        TestDatabase.Query("INSERT INTO BenefitRef VALUES (4, 'Life'), (6, 'Accidental Death')")
        TestDatabase.Query("INSERT INTO FlatExtraRef VALUES (3, 'PT')")
        TestDatabase.Query("INSERT INTO Applicant (CaseID, FirstName, Surname) VALUES (100, 'John', 'Smith')")
        TestDatabase.Query("INSERT INTO CedingCaseBenefit (CaseID, ApplicantID, BenefitRefID, ReinsuranceAmt) VALUES (100, 1, 4, 250000)")
        TestDatabase.Query("INSERT INTO Request (CedingCaseBenefitID, CaseID, ReinsurerID, ContactID, StatusCode) VALUES (1, 100, 1, 7, 'REQUEST_SENT')")
        TestDatabase.Query("INSERT INTO Response (RequestID, CaseID) VALUES (1, 100)")
        ' JobXML carries the extranet address inside the HTTPS element. RequestXML carries the
        ' TransRefGUID case-100, the same name StoreReply gives the reply file.
        TestDatabase.Query("INSERT INTO XMLResponseQueue (ID, ContactID, JobXML, RequestXML, ResponseStatus, TimeStart, Retry) VALUES (100, 7, @p0, @p1, @p2, @p3, @p4)",
            "<Job><REINSURER><TRANSPORT TYPE=""EXTRANET""><HTTPS UNAME=""fac"" PASSWORD=""secret"" PROXYIP="""" PROXYUSERNAME="""" PROXYPASSWORD="""">" & psExtranet & "</HTTPS></TRANSPORT></REINSURER></Job>",
            "<TXLifeRequest><TransRefGUID>case-100</TransRefGUID><TransType tc=""55101"">Facultative Request</TransType><TransExeDate/><TransExeTime/></TXLifeRequest>",
            psStatus, If(pdTimeStart = Nothing, Now.AddMinutes(-1), pdTimeStart), piRetry)
    End Sub

    ''' <summary>
    ''' Builds one Coverage for the reply: psKey is its CoverageKey, psStatus becomes the
    ''' LifeCovStatus tc code and psDetails goes inside the LifeParticipant. The amounts are fixed,
    ''' with 100000 reinsured against 500000 current.
    ''' </summary>
    Private Shared Function Coverage(ByVal psKey As String, ByVal psStatus As String, ByVal psDetails As String) As String
        Return "<Coverage><CoverageKey>" & psKey & "</CoverageKey><CurrentAmt>500000</CurrentAmt><ReinsuredAmt>100000</ReinsuredAmt><CoverageName>Cover</CoverageName>" &
            "<LifeParticipant PartyID=""P1""><LifeParticipantRoleCode tc=""1"">Reinsurer</LifeParticipantRoleCode><LifeCovStatus tc=""" & psStatus & """/>" & psDetails & "</LifeParticipant></Coverage>"
    End Function

    ''' <summary>Stores the reinsurer's TXLife reply for case-100 in the extranet's folder.</summary>
    Private Shared Sub StoreReply(ByVal poExtranet As Extranet, ByVal psTransResult As String, ByVal psCoverages As String)
        ' psTransResult becomes the TransType tc: 55102 for an answer or 0 for an error in the
        ' tests below.
        File.WriteAllText(Path.Combine(poExtranet.Folder, "case-100.xml"),
            "<?xml version=""1.0""?><TXLife><UserAuthRequest><VendorApp><VendorName>Acme Re</VendorName></VendorApp></UserAuthRequest><TXLifeResponse>" &
            "<TransRefGUID>case-100</TransRefGUID><TransType tc=""" & psTransResult & """>Reply to the request</TransType><OLife><Holding><Policy>" &
            "<PolNumber>P-100</PolNumber><AsOfDate>2026-12-15</AsOfDate><AsOfTime>10:00:00</AsOfTime><Life>" & psCoverages & "</Life>" &
            "<Party id=""P1""><PartyKey>1</PartyKey><GovtID>123</GovtID><FullName>John Smith</FullName><Person><FirstName>John</FirstName><LastName>Smith</LastName></Person></Party>" &
            "</Policy></Holding></OLife></TXLifeResponse></TXLife>")
    End Sub

    ''' <summary>
    ''' Settings are loaded fresh on each call, so values changed with SetConfig earlier in the test
    ''' take effect.
    ''' </summary>
    Private Shared Sub Process()
        Dim loConfiguration As New ResponseConfiguration()
        loConfiguration.Load()
        Call New Global.ResponseService.Response(loConfiguration).Process("100", "7")
    End Sub

    ''' <summary>
    ''' Reads the database on each call, so values asserted after Process reflect what Process
    ''' wrote.
    ''' </summary>
    Private Shared Function QueueRow() As DataRow
        Return TestDatabase.Query("SELECT * FROM XMLResponseQueue WHERE ID = 100 AND ContactID = 7").Rows(0)
    End Function

    <Fact>
    Public Sub ProcessAppliesTheReinsurersAnswer()
        ' The extranet process ends when the Using block is left, so Process must run inside it,
        ' while the assertions that follow need only the database.
        Using loExtranet As New Extranet()
            QueueCase(loExtranet.Address)
            ' Key 1 is approved with a 150 percent table rating and a PT flat extra of 2.5 for 5
            ' years; key 2 is declined with an empty amount, an empty rating percent and the flat
            ' extra code XX.
            StoreReply(loExtranet, "55102",
                Coverage("1", "24", "<ApprovedAmt>200000</ApprovedAmt><ReinsurerComments>Approved at table D.</ReinsurerComments><PermTableRating Percent=""150"">Table D</PermTableRating>" &
                    "<FlatExtra><FlatExtraPT>PT</FlatExtraPT><FlatExtraYears>5</FlatExtraYears><FlatAmount>2.5</FlatAmount></FlatExtra>") &
                Coverage("2", "35", "<ApprovedAmt></ApprovedAmt><ReinsurerComments>Declined.</ReinsurerComments><PermTableRating Percent=""""></PermTableRating>" &
                    "<FlatExtra><FlatExtraPT>XX</FlatExtraPT><FlatExtraYears>2</FlatExtraYears><FlatAmount>1</FlatAmount></FlatExtra>"))
            Process()
        End Using

        ' A complete answer marks the row Received, with Success as its message, and keeps the
        ' reply XML.
        Dim loQueue As DataRow = QueueRow()
        Assert.Equal("Received", loQueue("ResponseStatus"))
        Assert.Equal("Success", loQueue("ErrorMessage"))
        Assert.Contains("<PolNumber>P-100</PolNumber>", CStr(loQueue("ResponseXML")))

        ' Single also proves that the declined coverage, whose Percent is empty, added no Rate
        ' row.
        Dim loRate As DataRow = TestDatabase.Query("SELECT * FROM Rate").Rows.Cast(Of DataRow).Single()
        Assert.Equal(150D, loRate("Factor"))
        Assert.Equal("Table D", loRate("TableDesc"))

        Dim loLife As DataRow = TestDatabase.Query("SELECT * FROM Response WHERE RequestID = 1").Rows(0)
        ' 24 is the LifeCovStatus tc sent for key 1; it is stored as the reinsurer's status, while
        ' the response's own status becomes Received.
        Assert.Equal(24, loLife("ReinsurerStatusCode"))
        Assert.Equal("Received", loLife("StatusCode"))
        Assert.Equal(200000D, loLife("ApprovedReinsuranceAmt"))
        Assert.Equal("Approved at table D.", loLife("ReinsurerComments"))
        Assert.Equal(loRate("RateID"), loLife("FinalRateID"))
        ' 3 is the FlatExtraRef ID whose abbreviation PT matches FlatExtraPT, and the years and
        ' amount are stored as decimals.
        Assert.Equal(3, loLife("FinalFlatExtraCode"))
        Assert.Equal(2.5D, loLife("FinalFlatExtraAmt"))
        Assert.Equal(5D, loLife("FinalFlatExtraTime"))
        Assert.False(IsDBNull(loLife("FirstResponseDate")))

        ' The second benefit was not on the case: its benefit, request and response rows are made.
        Dim loBenefit As DataRow = TestDatabase.Query("SELECT * FROM CedingCaseBenefit WHERE BenefitRefID = 6").Rows(0)
        ' The new benefit takes the case's applicant and the coverage's ReinsuredAmt of 100000,
        ' not its CurrentAmt of 500000.
        Assert.Equal(1, loBenefit("ApplicantID"))
        Assert.Equal(100000D, loBenefit("ReinsuranceAmt"))
        Dim loRequest As DataRow = TestDatabase.Query("SELECT * FROM Request WHERE CedingCaseBenefitID = @p0", loBenefit("CedingCaseBenefitID")).Rows(0)
        ' The new request takes contact 7 from the queue row and is left REQUEST_SENT, like
        ' request 1.
        Assert.Equal(7, loRequest("ContactID"))
        Assert.Equal("REQUEST_SENT", loRequest("StatusCode"))
        Dim loDeclined As DataRow = TestDatabase.Query("SELECT * FROM Response WHERE RequestID = @p0", loRequest("RequestID")).Rows(0)
        Assert.Equal(35, loDeclined("ReinsurerStatusCode"))
        Assert.Equal("Declined.", loDeclined("ReinsurerComments"))
        ' The empty Percent gives no rate, so FinalRateID stays null.
        Assert.True(IsDBNull(loDeclined("FinalRateID")))
        ' XX is no abbreviation in FlatExtraRef: the flat extra is kept without a code.
        Assert.True(IsDBNull(loDeclined("FinalFlatExtraCode")))
        Assert.Equal(1D, loDeclined("FinalFlatExtraAmt"))
    End Sub

    <Theory, InlineData("en-US"), InlineData("sv-SE")>
    Public Sub NoConnectionRetriesInsideWorkingHoursThenFails(ByVal psCulture As String)
        ' FreePort stops its listener before returning, so nothing listens on this port and the
        ' connection is refused.
        QueueCase("http://127.0.0.1:" & FreePort() & "/")
        ' The dates written to the database do not depend on the machine's culture.
        InCulture(psCulture, AddressOf Process)
        Dim loQueue As DataRow = QueueRow()
        Assert.Equal("Pending", loQueue("ResponseStatus"))
        ' The first failure counts as retry 1 of the 3 that Reset puts in ResponseApp_Retries, and
        ' the row goes back to Pending instead of Failed.
        Assert.Equal(1, loQueue("Retry"))
        Assert.Equal("Unable to connect to reinsurer. - Retry 1 of 3", loQueue("ErrorMessage"))
        ' The next try is an Interval (5 minutes) on, moved into working hours (8 to 18) on a weekday.
        Dim ldNext As Date = CDate(loQueue("TimeStart"))
        ' With Reset's Interval of 5, the next start is at least five minutes away, less five
        ' seconds of slack for clock timing.
        Assert.True(ldNext >= Now.AddMinutes(5).AddSeconds(-5))
        Assert.InRange(ldNext.Hour, 8, 18)
        Assert.DoesNotContain(ldNext.DayOfWeek, {DayOfWeek.Saturday, DayOfWeek.Sunday})
        ' A start beyond five minutes on must have been moved to 8:00 of its day. For example, a
        ' run at 20:00 on a Friday gives 20:05, outside working hours, so the next try lands at
        ' 8:00 on Monday.
        If ldNext > Now.AddMinutes(5).AddSeconds(5) Then Assert.Equal(ldNext.Date.AddHours(8), ldNext)

        ' With Retry already at the limit of 3, the next failed connection fails the row instead
        ' of scheduling another try.
        TestDatabase.Query("UPDATE XMLResponseQueue SET Retry = 3")
        Process()
        Assert.Equal("Failed", QueueRow()("ResponseStatus"))
    End Sub

    <Theory>
    <InlineData(Nothing, "Failed", "Error received from reinsurer.")>
    <InlineData("0", "Failed", "Reply to the request")>
    <InlineData("22", "Pending", "Case returned with status 'Processing'. - Retry 1 of 3")>
    <InlineData("99", "Pending", "Invalid status received for one or more benefits. - Retry 1 of 3")>
    <InlineData("<Unknown/>", "Failed", "Invalid response received from reinsurer.")>
    Public Sub RepliesThatDoNotCompleteTheCase(ByVal psReply As String, ByVal psStatus As String, ByVal psMessage As String)
        ' Each case has a fresh extranet whose folder holds at most the reply written below.
        Using loExtranet As New Extranet()
            QueueCase(loExtranet.Address)
            ' No stored reply: the extranet answers TXResponseCriticalError. tc 0: the TransType is an error.
            Select Case psReply
                ' The message expected for this case is the error TransType's own text.
                Case "0"
                    StoreReply(loExtranet, "0", "")
                Case "22", "99"
                    ' Status 22 is a case still being processed and 99 one that is not accepted;
                    ' as the expected messages show, both leave the row Pending for a retry.
                    StoreReply(loExtranet, "55102", Coverage("1", psReply, "<ApprovedAmt/><ReinsurerComments/><PermTableRating Percent=""""/>"))
                Case "<Unknown/>"
                    ' The file is not a TXLife document at all, so the row fails at once.
                    File.WriteAllText(Path.Combine(loExtranet.Folder, "case-100.xml"), psReply)
            End Select
            Process()
        End Using
        Assert.Equal(psStatus, QueueRow()("ResponseStatus"))
        Assert.Equal(psMessage, QueueRow()("ErrorMessage"))
    End Sub

    <Fact>
    Public Sub ServicePollsTheQueueWhenItRuns()
        ' 0.05 minutes is three seconds, so the service polls often enough to finish within the
        ' wait.
        TestDatabase.SetConfig("ResponseApp_Interval", 0.05)
        Using loExtranet As New Extranet()
            QueueCase(loExtranet.Address, psStatus:="Pending")
            ' Not yet due, and past its retries: both stay Pending.
            TestDatabase.Query("INSERT INTO XMLResponseQueue (ID, ContactID, JobXML, RequestXML, ResponseStatus, TimeStart, Retry) SELECT ID, 8, JobXML, RequestXML, 'Pending', @p0, 0 FROM XMLResponseQueue", Now.AddHours(1))
            ' Contact 9 keeps row 7's past start time but already has Retry 4, beyond the 3
            ' allowed.
            TestDatabase.Query("INSERT INTO XMLResponseQueue (ID, ContactID, JobXML, RequestXML, ResponseStatus, TimeStart, Retry) SELECT ID, 9, JobXML, RequestXML, 'Pending', TimeStart, 4 FROM XMLResponseQueue WHERE ContactID = 7")
            StoreReply(loExtranet, "55102", Coverage("1", "24", "<ApprovedAmt>200000</ApprovedAmt><ReinsurerComments/><PermTableRating Percent=""""/>"))
            Using loService As New MonoService(Path.Combine(OutputFolder, "ResponseService.exe"))
                ' The service stops when its Using block ends, before the extranet does, and the
                ' 60 seconds leave time for mono-service to start it.
                Assert.True(WaitFor(Function() CStr(QueueRow()("ResponseStatus")) = "Received", 60))
            End Using
        End Using
        ' Both rows still read Pending after row 7 was received, so the service took only the due
        ' row that was within its retries.
        Assert.Equal({"Pending", "Pending"}, TestDatabase.Query("SELECT ResponseStatus FROM XMLResponseQueue WHERE ContactID IN (8, 9)").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub StopWaitsForTheCaseInHand()
        ' An extranet that takes the request and answers only when the test closes the connection.
        Dim loExtranet As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port, which is then read back for the queue row.
        loExtranet.Start()
        QueueCase("http://127.0.0.1:" & CType(loExtranet.LocalEndpoint, Net.IPEndPoint).Port & "/", psStatus:="Pending")
        Using loService As New MonoService(Path.Combine(OutputFolder, "ResponseService.exe"))
            ' Pending turns true once the service has connected, meaning it has taken the row and
            ' sent its request.
            Assert.True(WaitFor(Function() loExtranet.Pending(), 40))
            ' The connection is accepted but never answered, so the service stays inside its
            ' request.
            Using loConnection As Net.Sockets.TcpClient = loExtranet.AcceptTcpClient()
                ' After the stop signal the service gets two seconds and must still be alive,
                ' because it waits for the case in hand.
                loService.Stop()
                Threading.Thread.Sleep(2000)
                Assert.NotNull(loService.Running())
            End Using
            ' Leaving the Using block closes the connection, which ends the request in failure,
            ' and the stop must then finish within 30 seconds.
            Assert.True(WaitFor(Function() loService.Running() Is Nothing, 30))
        End Using
        loExtranet.Stop()
        ' The interrupted case is recorded as an ordinary failed connection: Pending with retry 1
        ' of 3, not Failed.
        Assert.Equal("Pending", QueueRow()("ResponseStatus"))
        Assert.Equal("Unable to connect to reinsurer. - Retry 1 of 3", QueueRow()("ErrorMessage"))
    End Sub

End Class
