Imports Npgsql

''' <summary>
''' The tests' own access to the database that config.xml names, to lay out rows and read them back.
''' </summary>
Public Module TestDatabase

    ''' <summary>
    ''' The test assembly's folder, where config.xml and the service executables are found.
    ''' </summary>
    Public ReadOnly OutputFolder As String = Path.GetDirectoryName(GetType(TestDatabase).Assembly.Location)

    Public Function ConnectionString() As String
        Dim loConfig As New XmlDocument()
        loConfig.Load(Path.Combine(OutputFolder, "config.xml"))
        ' config.xml is read on every call rather than cached, so a test that edits it changes
        ' what the next query connects to.
        Return loConfig.SelectSingleNode("/Application/Database/Connection[@id='FAC']").InnerText.Trim()
    End Function

    ''' <summary>Runs SQL whose values are @p0, @p1 …; returns the rows it reads.</summary>
    Public Function Query(ByVal psSQL As String, ByVal ParamArray paValues() As Object) As DataTable
        Using loConnection As New NpgsqlConnection(ConnectionString())
            loConnection.Open()
            Using loCommand As New NpgsqlCommand(psSQL, loConnection)
                For liIndex As Integer = 0 To paValues.Length - 1
                    ' Values bind by position: the first is @p0, the second @p1, and so on.
                    loCommand.Parameters.AddWithValue("p" & liIndex, paValues(liIndex))
                Next
                Dim loTable As New DataTable()
                Using loReader As NpgsqlDataReader = loCommand.ExecuteReader()
                    ' Statements that read no rows, such as INSERT, UPDATE or TRUNCATE, leave the
                    ' table empty.
                    loTable.Load(loReader)
                End Using
                Return loTable
            End Using
        End Using
    End Function

    Public Function Scalar(ByVal psSQL As String, ByVal ParamArray paValues() As Object) As Object
        Dim loTable As DataTable = Query(psSQL, paValues)
        ' An empty result gives Nothing instead of an error.
        If loTable.Rows.Count = 0 Then Return Nothing
        Return loTable.Rows(0)(0)
    End Function

    Public Sub SetConfig(ByVal psKey As String, ByVal poLongValue As Object, Optional ByVal psTextValue As String = Nothing)
        ' A Nothing for either value is written as DBNull, so a setting can hold only a long or
        ' only a text. A key with no ConfigInfo row is left unchanged, since this is an UPDATE.
        Query("UPDATE ConfigInfo SET LongValue = @p1, TextValue = @p2 WHERE ConfigKey = @p0", psKey, If(poLongValue, DBNull.Value), If(CObj(psTextValue), DBNull.Value))
    End Sub

    ''' <summary>Empties the case tables and puts the settings back as schema.sql has them.</summary>
    Public Sub Reset()
        ' RESTART IDENTITY resets the serial keys, so each test's first rows get ID 1.
        Query("TRUNCATE XMLResponseQueue, XMLSendQueue, Request, Response, CedingCaseBenefit, Applicant, Rate, Reinsurer, BenefitRef, FlatExtraRef RESTART IDENTITY")
        SetConfig("SendingEnabled", 1)
        SetConfig("ResponseApp_Retries", 3)
        SetConfig("ResponseApp_Interval", 5)
        SetConfig("ResponseApp_StartTime", 8)
        SetConfig("ResponseApp_StopTime", 18)
        SetConfig("Email", Nothing, "127.0.0.1")
        SetConfig("SenderApp_StartTime", Nothing, "")
        SetConfig("SenderApp_Interval", 60)
        SetConfig("SenderApp_Threads", 4)
        SetConfig("SenderApp_ReportSendTime", 6)
        ' The report date starts at a past value, which the sender tests watch for a change.
        SetConfig("SenderApp_ReportDate", Nothing, "01/01/2000")
    End Sub

End Module
