''' <summary>
''' Checks how settings are loaded and how both services end when the database cannot be reached.
''' Each test starts from TestDatabase.Reset, so ConfigInfo holds the defaults that Reset writes.
''' The first test loads settings, then points config.xml at port 1 and restores the file in Finally
''' even if the assertion fails. The second works on a copy of the output folder, so its broken
''' config.xml never touches the shared one, and then waits first for the event log entry and then
''' for the process to end.
''' </summary>
Public Class ConfigurationTests

    Public Sub New()
        TestDatabase.Reset()
    End Sub

    <Fact>
    Public Sub LoadReadsConfigXmlAndConfigInfoAndFailsWithoutDatabase()
        TestDatabase.SetConfig("ResponseApp_Interval", 2)
        Dim loConfiguration As New Global.ResponseService.Configuration()
        loConfiguration.Load()
        Assert.Equal(Global.ResponseService.Provider.Oracle, loConfiguration.DatabaseProvider)
        Assert.Equal(3, loConfiguration.Retries)
        ' Interval is read in minutes: the value 2 set above gives 120000 milliseconds.
        Assert.Equal(120000, loConfiguration.Interval)
        Assert.Equal(8, loConfiguration.StartTime)
        Assert.Equal(18, loConfiguration.StopTime)
        Assert.True(loConfiguration.SendingEnabled)

        Dim lsConfigFile As String = Path.Combine(TestDatabase.OutputFolder, "config.xml")
        Dim lsConfig As String = File.ReadAllText(lsConfigFile)
        Try
            File.WriteAllText(lsConfigFile, lsConfig.Replace("Port=5432", "Port=1"))
            Dim loError As Exception = Assert.Throws(Of Exception)(Sub() loConfiguration.Load())
            Assert.Equal("Unable to connect to FAC Console database.", loError.Message)
        Finally
            File.WriteAllText(lsConfigFile, lsConfig)
        End Try
    End Sub

    ' Each service logs under the name that its installer gives it.
    <Theory, InlineData("ResponseService.exe", "FACConsoleResponseService"), InlineData("SenderService.exe", "FACConsoleSenderService")>
    Public Sub ServiceEndsWhenTheDatabaseIsUnreachable(ByVal psExe As String, ByVal psServiceName As String)
        Dim lsFolder As String = NewFolder()
        For Each lsFile As String In Directory.GetFiles(OutputFolder)
            File.Copy(lsFile, Path.Combine(lsFolder, Path.GetFileName(lsFile)))
        Next
        File.WriteAllText(Path.Combine(lsFolder, "config.xml"), File.ReadAllText(Path.Combine(lsFolder, "config.xml")).Replace("Port=5432", "Port=1"))
        ' Earlier entries from this source are counted first, because the event log folder is
        ' shared between runs and old entries would otherwise satisfy the wait.
        Dim liLogged As Integer = EventLogEntries().Count(Function(e) e.Contains("Source: " & psServiceName))
        Using loService As New MonoService(Path.Combine(lsFolder, psExe))
            Assert.True(WaitFor(Function() EventLogEntries().Count(Function(e) e.Contains("Source: " & psServiceName) And e.Contains("Unable to connect to FAC Console database.")) > liLogged, 30))
            Assert.True(WaitFor(Function() loService.Running() Is Nothing, 30))
        End Using
    End Sub

End Class
