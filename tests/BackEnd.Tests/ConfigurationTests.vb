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

End Class
